' Stand-in for the ActiveFile COM file component, which can't be had on this host: only the
' members that the pages call. It hands on to the framework (System.IO.Compression for zips,
' MimeMapping for MIME types, HttpContext.Current for the request and the response) and reads
' the pages' Windows paths on this host, a "\" being a "/".
Imports System.IO
Imports System.IO.Compression
Imports System.Web

Namespace ActiveFile

    Friend Module Paths
        Public Function Local(ByVal sPath As String) As String
            Return sPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        End Function
    End Module

    Public Class Directory
        Public Path As String
        ' The folder's files from the last GetDataSource, counted from 1.
        Public files As New Collection

        ' The folder's entries: FName, FType ("file" or "directory") and FDate. The only list
        ' type the pages ask for is "all".
        Public Function GetDataSource(ByVal listType As String, ByVal pattern As String) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("FName")
            dt.Columns.Add("FType")
            dt.Columns.Add("FDate", GetType(DateTime))
            files = New Collection
            If Not IO.Directory.Exists(Local(Path)) Then Return dt
            For Each sDir As String In IO.Directory.GetDirectories(Local(Path), pattern)
                dt.Rows.Add(IO.Path.GetFileName(sDir), "directory", IO.Directory.GetLastWriteTime(sDir))
            Next
            For Each sFile As String In IO.Directory.GetFiles(Local(Path), pattern)
                dt.Rows.Add(IO.Path.GetFileName(sFile), "file", IO.File.GetLastWriteTime(sFile))
                files.Add(New File With {.Name = sFile})
            Next
            Return dt
        End Function
    End Class

    Public Class File
        Public Name As String

        Public ReadOnly Property FileName() As String
            Get
                Return IO.Path.GetFileName(Local(Name))
            End Get
        End Property

        Public ReadOnly Property Size() As Long
            Get
                Return New FileInfo(Local(Name)).Length
            End Get
        End Property

        Public ReadOnly Property MimeType() As String
            Get
                Return MimeMapping.GetMimeMapping(FileName)
            End Get
        End Property

        Public Sub CreateTemp(ByVal folder As String)
            IO.Directory.CreateDirectory(Local(folder))
            Name = IO.Path.Combine(Local(folder), IO.Path.GetRandomFileName())
            IO.File.WriteAllBytes(Name, New Byte() {})
        End Sub

        Public Function ImportCLR() As Byte()
            Return IO.File.ReadAllBytes(Local(Name))
        End Function

        ' Writes the first column of the reader's row into the file.
        Public Sub ExportCLR(ByVal reader As Object)
            If reader.Read() Then IO.File.WriteAllBytes(Local(Name), reader.GetValue(0))
        End Sub

        ' Sends the file as the whole response and ends it. No caller gives the options a value.
        Public Sub DownloadCLR(ByVal option1 As Object, ByVal option2 As Object, ByVal option3 As Object, ByVal option4 As Object)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.ClearContent()
            response.ContentType = MimeType
            response.BinaryWrite(ImportCLR())
            response.End()
        End Sub

        Public Sub Delete()
            IO.File.Delete(Local(Name))
        End Sub
    End Class

    ' A posted input: the saved File, its non-empty values and its content type.
    Public Class FormInput
        Public File As File
        Public Value As New List(Of String)
        Public ContentType As String
    End Class

    Public Class Post
        Public MaxTotalFileSize As Integer
        Private saved As New Dictionary(Of String, File)

        ' Saves the request's posted files into the folder under their own names, replacing
        ' files of the same name; the callers' 2 and False ask for nothing else.
        Public Sub Upload(ByVal folder As String, ByVal mode As Integer, ByVal unique As Boolean)
            Dim files As HttpFileCollection = HttpContext.Current.Request.Files
            IO.Directory.CreateDirectory(Local(folder))
            For Each sKey As String In files
                Dim sName As String = IO.Path.GetFileName(Local(files(sKey).FileName))
                If sName <> "" Then
                    saved(sKey) = New File With {.Name = IO.Path.Combine(Local(folder), sName)}
                    files(sKey).SaveAs(saved(sKey).Name)
                End If
            Next
        End Sub

        Public Function FormInputsCLR(ByVal name As String) As FormInput
            Dim input As New FormInput
            If saved.ContainsKey(name) Then
                input.File = saved(name)
                input.Value.Add(input.File.FileName)
                input.ContentType = HttpContext.Current.Request.Files(name).ContentType
            End If
            For Each sValue As String In If(HttpContext.Current.Request.Form.GetValues(name), New String() {})
                If sValue <> "" Then input.Value.Add(sValue)
            Next
            Return input
        End Function
    End Class

    Public Class Archive
        Public TempDirectory As String
        Private zip As ZipArchive

        Public Function CreateTempDir(ByVal folder As String) As String
            Return IO.Directory.CreateDirectory(IO.Path.Combine(Local(folder), IO.Path.GetRandomFileName())).FullName
        End Function

        ' Adds the file to the zip, made if absent; the zip is written at CloseArchive. The
        ' callers' flags ask for nothing else.
        Public Sub AddCLR(ByVal zipFile As String, ByVal file As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal level As Integer, ByVal flag3 As Boolean)
            If zip Is Nothing Then zip = IO.Compression.ZipFile.Open(Local(zipFile), ZipArchiveMode.Update)
            zip.CreateEntryFromFile(Local(file), IO.Path.GetFileName(Local(file)), CompressionLevel.Optimal)
        End Sub

        Public Sub CloseArchive()
            zip.Dispose()
            zip = Nothing
            If TempDirectory <> "" Then IO.Directory.Delete(TempDirectory, True)
        End Sub

        ' Zips the folder's files, the zip itself left out.
        Public Sub CreateArchive(ByVal folder As String, ByVal zipFile As String)
            Dim sZip As String = IO.Path.GetFullPath(Local(zipFile))
            Using z As ZipArchive = IO.Compression.ZipFile.Open(sZip, ZipArchiveMode.Create)
                For Each sFile As String In IO.Directory.GetFiles(Local(folder))
                    If IO.Path.GetFullPath(sFile) <> sZip Then z.CreateEntryFromFile(sFile, IO.Path.GetFileName(sFile))
                Next
            End Using
        End Sub
    End Class

End Namespace
