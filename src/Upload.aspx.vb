Imports System.IO
Imports ActiveFile
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class Upload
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ad As New ActiveFile.Directory
        Dim ap As New ActiveFile.Post
        Dim sDir As String

        sDir = CStr(Session("CurDir"))
        ad.Path = sDir

        ap.MaxTotalFileSize = -1
        Try
            ap.Upload(ad.Path, 2, False)
            Response.Redirect(CStr(Session("ReturnPage")), True)

            Return
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try

    End Sub

End Class
