<%@ Page Language="C#" %>
<html><body>
<form action="UploadDB.aspx?ACTION=POST" method="post" enctype="multipart/form-data">Title <input name="TITLE"> <input type="file" name="FILE"> <input type="submit" value="Store"></form>
<form action="UploadDB.aspx"><input type="hidden" name="ACTION" value="BLOB">File name <input name="FILE"> <input type="submit" value="Fetch"></form>
</body></html>
