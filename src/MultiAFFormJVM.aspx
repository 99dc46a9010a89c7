<%@ Page Language="C#" AutoEventWireup="false" Inherits="VB.MultiAFFormJVM" %>
<html><body>
<asp:Panel ID="Panel1" Runat="server">
    <P>Files <asp:HyperLink id="Hlinkdir" runat="server" NavigateUrl="MultiAFFormJVM.aspx?action=ROOT::root">Root directory</asp:HyperLink></P>
    <asp:DataGrid ID="DataGrid1" Runat="server" AutoGenerateColumns="False">
        <Columns>
            <asp:HyperLinkColumn HeaderText="Name" DataTextField="FName" DataNavigateUrlField="HLink" DataNavigateUrlFormatString="MultiAFFormJVM.aspx?action={0}" />
            <asp:BoundColumn HeaderText="Type" DataField="FType" />
            <asp:BoundColumn HeaderText="Date" DataField="FDate" />
        </Columns>
    </asp:DataGrid>
    <P>File Operations</P>
    <P><asp:HyperLink id="HyperLink1" runat="server" NavigateUrl="MultiAFFormJVM.aspx?action=zip::root">Zip Files</asp:HyperLink></P>
</asp:Panel>
<form action="Upload.aspx" method="post" enctype="multipart/form-data"><input type="file" name="FILE"> <input type="submit" value="Upload"></form>
</body></html>
