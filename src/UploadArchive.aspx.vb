Imports System.IO
Imports ActiveFile
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class UploadArchive
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Dim sBaseDir As String = "c:\Briefcase"
    Dim sZipDir As String
    Dim sZipFile As String = "asft.zip"

    Private Sub UploadToArchive()
        Dim ad As New ActiveFile.Directory
        Dim ap As New ActiveFile.Post
        Dim aa As New ActiveFile.Archive
        Dim sUserName As String
        Dim fname As String

        sUserName = User.Identity.Name
        If InStr(sUserName, "\") = 0 Then
            sZipDir = sBaseDir & "\" & sUserName
        Else
            sZipDir = sBaseDir & "\" & Mid(sUserName, (InStr(sUserName, "\") + 1))
        End If

        sZipFile = sZipDir & "\" & sZipFile

        'Upload the file into the directory that
        'stores the zip file.
        ad.Path = sZipDir
        ap.Upload(ad.Path, 2, False)
        fname = sZipDir & "\" & ap.FormInputsCLR("FILE").File.FileName
        ap = Nothing

        'create a temp dir, required for open or create archive
        aa.TempDirectory = aa.CreateTempDir("c:\briefcase\temp")
        aa.AddCLR(sZipFile, fname, False, False, 6, False)

        aa.CloseArchive()
    End Sub

    Private Sub DownloadFromDB()
        Dim oRs As System.Data.OleDb.OleDbDataReader
        Dim oCn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & Server.MapPath("archive.mdb") & "';User Id=admin;Password=;")
        Dim oCmd As New System.Data.OleDb.OleDbCommand("SELECT BLOB FROM ARCHIVE where ID=1 ", oCn)

        Dim oFile As New ActiveFile.File

        oCn.Open()

        oRs = oCmd.ExecuteReader(CommandBehavior.SequentialAccess)
        oFile.CreateTemp("C:\briefcase\TEMP")
        oFile.ExportCLR(oRs)

        Response.AddHeader("Content-Disposition", "inline; filename=download.jpg")
        oFile.DownloadCLR(Nothing, Nothing, Nothing, Nothing)
        oFile.Delete()
        oFile = Nothing

        oRs.Close()
        oCn.Close()
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sAction As String = LCase(Request.QueryString("ACTION"))
        Select Case sAction
            Case "post"
                UploadToArchive()
            Case Else
        End Select

        Response.Redirect("AFArchive.aspx")
    End Sub

End Class
