Imports System.IO
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class MultiAFFormJVM
    Inherits System.Web.UI.Page

    'This application requires an aspx file with the following controls.
    'Panel1, HLinkDir, DataGrid1, HyperLink1
    '  Dataview=DataGrid1

    '  Panel1=Panel1
    '  Hlinkdir=Hlinkdir
    '

    'The HTML required

    '<asp:Panel ID="Panel1" Runat="server">
    '    <P>Files <asp:HyperLink id="Hlinkdir" runat="server">Root directory</asp:HyperLink> 
    '    </P>
    '    <asp:DataGrid ID="DataGrid1" Runat="server"></asp:DataGrid>
    '    <P>File Operations</P>
    '    <P>
    '        <asp:HyperLink id="HyperLink1" runat="server">Zip Files</asp:HyperLink></P>
    '</asp:Panel>

    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink

    Dim sPath As String
    Dim sRootpath As String = "uploadDir"

    Dim sLookupKey As String = "all"

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Hlinkdir As System.Web.UI.WebControls.HyperLink

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Function CreateDataSource() As System.Collections.ICollection
        Dim dir As New ActiveFile.Directory
        Dim dt As New DataTable
        Dim i As Integer
        Dim dr As DataRow
        Dim dv As DataView

        dir.Path = Server.MapPath("uploadDir")
        dir.GetDataSource("all", "*")
        dt.Columns.Add(New DataColumn("File Name", GetType(String)))
        dt.Columns.Add(New DataColumn("File Size in bytes", GetType(Integer)))
        dt.Columns.Add(New DataColumn("MimeType", GetType(String)))

        For i = 1 To dir.files.Count
            dr = dt.NewRow()
            dr(0) = dir.files(i).FileName
            dr(1) = dir.files(i).Size
            dr(2) = dir.files(i).MimeType
            dt.Rows.Add(dr)
        Next i
        dv = New DataView(dt)

        Return dv
    End Function

    Sub ListDirectory(ByVal sListType As String)
        Dim dir As New ActiveFile.Directory
        Dim dt As DataTable
        Dim dv As DataView
        Dim i As Integer

        'Bind the DataGrid to the contents of the current folder(directory)

        'We need to add the link to the directory/file. 
        'The link is the name and the type, separated by "::"

        dir.Path = sPath                                 'Set the path to the current folder
        dt = dir.GetDataSource(sListType, "*")          'Get the directory listing for the requested types
        dt.Columns.Add("HLink")                         'We'll compute the hyperlink here and store it in HLink
        For i = 0 To dt.Rows.Count - 1                  'This is for each item returned by the GetDataSource call
            dt.Rows(i).Item("HLink") = CStr(dt.Rows(i).Item("FName")) & "::" & CStr(dt.Rows(i).Item("FType"))
        Next

        'If there are items, bind the datagrid
        'The ID on the DataGrid will display the content of the asp:Boundcolumn that references it

        If dt.Rows.Count <> 0 Then
            dv = dt.DefaultView
            dv.Sort = "FDate DESC"
            DataGrid1.DataSource = dv
            DataGrid1.DataBind()
        Else
            DataGrid1.Visible = False
        End If
    End Sub
    Private Sub ProcessAction(ByVal sName As String, ByVal sAction As String)
        'The name is the name of a file or directory, the action is the type, file or directory

        'If we have a file, send it to the client

        If sAction.ToLower() = "file" Then
            If Not IsInsideRoot(CStr(Session("CurDir")) & "\" & sName) Then
                sPath = CStr(Session("CurDir"))
                ListDirectory("all")
                Return
            End If
            Dim sFile As New ActiveFile.File
            sFile.Name = CStr(Session("CurDir")) & "\" & sName
            Response.Clear()
            sFile.DownloadCLR(Nothing, Nothing, Nothing, Nothing)
            Response.End()
            sFile = Nothing
            ListDirectory("all")
            Return
        End If

        'If we have a directory, make it the current directory

        If sAction.ToLower() = "directory" Then
            If Not IsInsideRoot(CStr(Session("CurDir")) & "\" & sName & "\") Then
                sPath = CStr(Session("CurDir"))
                ListDirectory("all")
                Return
            End If
            Session("CurDir") = CStr(Session("CurDir")) & "\" & sName & "\"
            sPath = CStr(Session("CurDir"))
            ListDirectory("all")
            Return
        End If

        'If root directory, go back to the root path
        If sAction.ToLower = "root" Then
            sPath = Server.MapPath(sRootpath)
            Session("CurDir") = sPath
        Else
            sPath = CStr(Session("CurDir"))
        End If
        ListDirectory("all")

    End Sub

    Private Function IsInsideRoot(ByVal sFullPath As String) As Boolean
        Dim sRoot As String = Path.GetFullPath(Server.MapPath(sRootpath)).TrimEnd(Path.DirectorySeparatorChar).ToLower() & Path.DirectorySeparatorChar
        Dim sCandidate As String = Path.GetFullPath(sFullPath).ToLower()
        Return sCandidate.StartsWith(sRoot) OrElse (sCandidate.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar) = sRoot
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Set the page to return to, linking back to this page with the root parameters
        Session("ReturnPage") = "MultiAFFormJVM.aspx?action=" & sRootpath & "::root"

        If IsNothing(Session("ReturnPage")) = False Then

        Else

        End If

        'Use this method to get the action and name on the click URL
        Dim aParams() As String

        aParams = Split(Request.QueryString.Get("action"), "::")
        If IsNothing(Session("CurDir")) = True Then
            Session("Mydir") = Server.MapPath("uploadDir")
            Session("CurDir") = Server.MapPath("uploadDir")

        End If

        If Request.QueryString.Get("action") = String.Empty Then
            Response.Buffer = True
            ProcessAction(String.Empty, String.Empty)
        Else
            If Request.QueryString.Get("action") = "zip::root" Then

                BuildZip()

            Else
                ProcessAction(aParams(0), aParams(1))
            End If
        End If
    End Sub

    Function GeneratePassword(ByVal passwordLength As Integer) As String

        ' Define supported password characters divided into groups.
        ' You can add (or remove) characters to (from) these groups.
        ' Vowel group.
        Dim PASSWORD_CHARS_VOWELS_LCASE As Char() = New Char() {"a"c, "e"c, "i"c, "o"c, "u"c}

        ' Consonant group.
        Dim PASSWORD_CHARS_CONSONANTS_LCASE As Char() = _
                              New Char() {"b"c, "c"c, "d"c, "f"c, "g"c, "h"c, "j"c, "k"c, "l"c, "m"c, "n"c, "p"c, "r"c, "s"c, "t"c, "v"c}

        ' Consonants that may be doubled.
        Dim PASSWORD_CHARS_LEGAL As Char() = New Char() {"c"c, "d"c, "f"c, "g"c, "l"c, "m"c, "n"c, "p"c, "r"c, "s"c, "t"c}

        ' Pseudo-random number generator.
        Dim rand As New Random()
        ' StringBuilder used to build the password.
        Dim password As New System.Text.StringBuilder()
        ' Latest character group used to prevent double characters.
        Dim suppressGroup As Boolean = False
        ' Add characters to the password.
        For i As Integer = 0 To passwordLength
            If password.Length > 0 And suppressGroup = False And rand.Next(100) < 10 Then


                password.Append(PASSWORD_CHARS_LEGAL(rand.Next(PASSWORD_CHARS_LEGAL.Length)), 2)
                i = i + 1
                suppressGroup = True
                ' append 2 characters and skip next iteration

            Else
                If suppressGroup = False And rand.Next(100) < 90 Then

                    password.Append(PASSWORD_CHARS_CONSONANTS_LCASE(rand.Next(PASSWORD_CHARS_CONSONANTS_LCASE.Length)))
                    suppressGroup = True
                    ' append character and force switching to different group
                Else
                    password.Append(PASSWORD_CHARS_VOWELS_LCASE(rand.Next(PASSWORD_CHARS_VOWELS_LCASE.Length)))
                    suppressGroup = False
                    ' append character and allow next character from the same group

                End If
            End If

        Next
        ' Truncate unnecessary characters.
        password.Length = passwordLength
        ' Return generated password.

        Return password.ToString()

    End Function


    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub BuildZip()

        Dim afArchive As New ActiveFile.Archive

        If File.Exists(Session("CurDir") + "\myzip.zip") = False Then
            afArchive.CreateArchive(Session("CurDir"), Session("CurDir") + "\myzip.zip")

        End If

        Response.Redirect("MultiAFFormJVM.aspx")

    End Sub
End Class
