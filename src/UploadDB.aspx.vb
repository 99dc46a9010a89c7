' Serves a small file archive kept in the archive.mdb Access database beside the page, choosing
' the work from the ACTION query value. For POST, the upload is saved to a temp folder first, then
' its bytes and details become a new ARCHIVE row through a DataSet and adapter. For BLOB, the
' stored bytes for a file name are written to a temp file and sent to the client. Page_Load ends
' by redirecting to AFDBase.aspx.
Imports System.Data
Imports System.Data.OleDb

Public Class UploadDB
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

    ''' <summary>
    ''' A row is written only when both the FILE and TITLE inputs carry values.
    ''' </summary>
    Private Sub UploadToDB()
        Dim oPost As New ActiveFile.Post
        Dim oDirectory As New ActiveFile.Directory
        Dim sTemp As String = "c:\briefcase\temp"

        oDirectory.Path = sTemp
        ' The request is parsed here, so every FormInputsCLR lookup below must come after this
        ' call.
        oPost.Upload(oDirectory.Path, 2, False)

        If oPost.FormInputsCLR("FILE").Value.Count <> 0 And oPost.FormInputsCLR("TITLE").Value.Count <> 0 Then
            Dim dbConnect As New OleDbConnection
            ' The SELECT gives Fill the ARCHIVE schema so NewRow has the right columns, though it
            ' also loads every existing row.
            Dim dbStatementQuery As New OleDbCommand("SELECT * FROM ARCHIVE", dbConnect)
            Dim dbAdapter As New OleDbDataAdapter
            dbAdapter.SelectCommand = dbStatementQuery
            Dim dbStatementInsert As New OleDbCommand("INSERT INTO ARCHIVE(BLOB, FILENAME, MIMETYPE, TITLE) VALUES (?, ?, ?, ?)", dbConnect)

            dbStatementInsert.Connection = dbConnect
            ' OLE DB binds the ? markers by position, so these four must stay in the INSERT column
            ' order; each source column names the DataRow column Update reads.
            dbStatementInsert.Parameters.Add(New OleDbParameter("BLOB", OleDbType.VarBinary, 0, "BLOB"))
            dbStatementInsert.Parameters.Add(New OleDbParameter("FILENAME", OleDbType.VarWChar, 50, "FILENAME"))
            dbStatementInsert.Parameters.Add(New OleDbParameter("MIMETYPE", OleDbType.VarWChar, 50, "MIMETYPE"))
            dbStatementInsert.Parameters.Add(New OleDbParameter("TITLE", OleDbType.VarWChar, 50, "TITLE"))
            dbAdapter.InsertCommand = dbStatementInsert

            ' The connection string can be set after the commands are built because it is only
            ' needed at Open.
            dbConnect.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & Server.MapPath("archive.mdb") & "';User Id=admin;Password=;"
            dbConnect.Open()

            Dim dbDataSet As New DataSet
            dbAdapter.Fill(dbDataSet, "Archive")

            ' Rows.Add marks this row Added, and it is the only one, so Update issues one INSERT
            ' through InsertCommand.
            Dim dbRow As DataRow = dbDataSet.Tables("Archive").NewRow
            dbRow.Item("TITLE") = oPost.FormInputsCLR("TITLE").Value(Nothing)
            dbRow.Item("BLOB") = oPost.FormInputsCLR("FILE").File.ImportCLR
            dbRow.Item("MIMETYPE") = oPost.FormInputsCLR("FILE").ContentType
            dbRow.Item("FILENAME") = oPost.FormInputsCLR("FILE").File.FileName
            dbDataSet.Tables("Archive").Rows.Add(dbRow)

            dbAdapter.Update(dbDataSet, "Archive")
            dbConnect.Close()
        End If
        ' Errors are ignored from here, so removing the temp copy runs whether or not a row was
        ' inserted.
        On Error Resume Next
        oPost.FormInputsCLR("FILE").File.Delete()
    End Sub

    Private Sub DownloadFromDB(ByVal sFilename As String)
        Dim dbInputConnect As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & Server.MapPath("archive.mdb") & "';User Id=admin;Password=;")
        Dim dbInputStatement As New OleDbCommand("SELECT BLOB FROM ARCHIVE where filename = ?", dbInputConnect)
        ' Appending "" turns a missing FILE value into an empty string; Combine then gives the
        ' bare folder, which lacks the trailing separator and exits below.
        dbInputStatement.Parameters.Add(New OleDbParameter("FILENAME", OleDbType.VarWChar, 50)).Value = sFilename & ""
        Dim dbInputReader As OleDbDataReader
        Dim oFile As New ActiveFile.File
        ' GetFullPath puts the folder into the same form as the combined path, so the prefix test
        ' compares like with like.
        Dim sTempFolder As String = System.IO.Path.GetFullPath("c:\briefcase\temp").Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        Dim sTempPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(sTempFolder, sFilename & ""))
        ' Names that resolve outside the temp folder, such as ones with "..", end here; the
        ' trailing separator keeps a sibling like temp2 from matching.
        If Not sTempPath.ToLower().StartsWith(sTempFolder.ToLower() & System.IO.Path.DirectorySeparatorChar) Then Exit Sub
        dbInputConnect.Open()
        Try
            ' SequentialAccess streams the BLOB column instead of buffering the whole row.
            dbInputReader = dbInputStatement.ExecuteReader(CommandBehavior.SequentialAccess)
            oFile.Name = sTempPath
            oFile.ExportCLR(dbInputReader)
            Response.AddHeader("Content-Disposition", "inline; filename=" & sFilename)
            oFile.DownloadCLR(Nothing, Nothing, Nothing, Nothing)
        Finally
            ' DownloadCLR ends the response, so only a Finally gets to these.
            oFile.Delete()
            dbInputConnect.Close()
        End Try
        oFile = Nothing
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing or unrecognised ACTION falls to Case Else.
        Dim sAction As String = UCase(Request.QueryString("ACTION"))
        Dim sFilename As String = Request.QueryString("FILE")
        Select Case sAction
            Case "POST" : Call UploadToDB()
            Case "BLOB" : Call DownloadFromDB(sFilename)
            Case Else
        End Select
        ' Every action ends with this redirect, including unknown ones.
        Response.Redirect("AFDBase.aspx")
    End Sub

End Class
