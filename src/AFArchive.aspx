<%@ Page Language="C#" %>
<html><body>
<form action="UploadArchive.aspx?ACTION=post" method="post" enctype="multipart/form-data"><input type="file" name="FILE"> <input type="submit" value="Add to archive"></form>
</body></html>
