Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports Xunit

<Collection("site")>
Public Class FileManagerTests
    ''' <summary>
    ''' Tests share this folder and some never empty it, so most checks use Contains rather than
    ''' exact listings, and tests that need exact contents delete it first.
    ''' </summary>
    Private ReadOnly UploadDir As String = Path.Combine(Site.Src, "uploadDir")

    Private Shared Function Text(ByVal client As HttpClient, ByVal url As String) As String
        Return client.GetStringAsync(url).Result
    End Function

    ' Uploads each file from the page's form, a moment apart so that their dates differ.
    Private Shared Function Upload(ByVal client As HttpClient, ByVal ParamArray names() As String) As HttpResponseMessage
        Dim response As HttpResponseMessage = Nothing
        For Each name As String In names
            Threading.Thread.Sleep(100)
            response = client.PostAsync("Upload.aspx", Site.FileForm(name, "text of " & name)).Result
        Next
        ' Only the last upload's response comes back, and Nothing when no names are given.
        Return response
    End Function

    <Fact>
    Public Sub WebForm1OpensAnEmptyForm()
        ' The form must open directly onto the hidden-field div, with nothing rendered in between.
        Assert.Matches("<form [^>]*id=""Form1"">\s*<div class=""aspNetHidden"">", Text(Site.NewSession(), "WebForm1.aspx"))
    End Sub

    <Fact>
    Public Sub NewSessionsListTheFilesAlreadyInTheFolder()
        Directory.CreateDirectory(UploadDir)
        File.WriteAllText(Path.Combine(UploadDir, "left.txt"), "left")
        ' The file is written to disk rather than uploaded, and each page is opened in a fresh
        ' session, so the listing comes from the folder itself.
        Assert.Contains("action=left.txt::file", Text(Site.NewSession(), "MultiAFFormJVM.aspx"))
        Assert.Contains("action=left.txt::file", Text(Site.NewSession(), "MultiAFForm.aspx"))
    End Sub

    <Fact>
    Public Sub UploadSavesInTheCurrentFolderAndListsNewestFirst()
        Dim client As HttpClient = Site.NewSession()
        ' Opening the page first sets this session up for the file manager; without that step,
        ' Upload.aspx writes an error instead, as the test without a session checks.
        Text(client, "MultiAFForm.aspx")
        Dim response As HttpResponseMessage = Upload(client, "one.txt", "two.txt")
        Assert.Equal("/MultiAFForm.aspx?action=uploadDir::root", response.RequestMessage.RequestUri.PathAndQuery)
        Dim page As String = response.Content.ReadAsStringAsync().Result
        ' This passes when ">two.txt<" is found at or after index 0 and no later than ">one.txt<";
        ' for example, 500 and 800 pass, and a missing two.txt (-1) fails.
        Assert.InRange(page.IndexOf(">two.txt<"), 0, page.IndexOf(">one.txt<"))
        Assert.Equal("text of one.txt", File.ReadAllText(Path.Combine(UploadDir, "one.txt")))
    End Sub

    <Fact>
    Public Sub UploadWithoutAFileManagerSessionWritesTheError()
        ' With redirects off, the response is Upload.aspx's own: a 200 with an error body rather
        ' than a redirect.
        Dim response As HttpResponseMessage = Site.NewSession(False).PostAsync("Upload.aspx", Site.FileForm("lost.txt", "lost")).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.NotEmpty(response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub DownloadSendsTheFileWithItsContentType()
        Dim client As HttpClient = Site.NewSession()
        Text(client, "MultiAFForm.aspx")
        Upload(client, "page.html")
        ' The action value is a name and a kind, joined by "::".
        Dim response As HttpResponseMessage = client.GetAsync("MultiAFForm.aspx?action=page.html::file").Result
        Assert.Equal("text/html", response.Content.Headers.ContentType.MediaType)
        Assert.Equal("text of page.html", response.Content.ReadAsStringAsync().Result)
    End Sub

    ' IsInsideRoot: a name that leads out of the upload folder gets the listing instead.
    <Fact>
    Public Sub NamesOutsideTheUploadFolderGetTheListing()
        Dim client As HttpClient = Site.NewSession()
        Text(client, "MultiAFForm.aspx")
        Upload(client, "inside.txt")
        ' Both separators are tried because "\" is read as "/" on this host, and "..::directory"
        ' tries to move the current folder up.
        For Each action As String In {"..\VB.vbproj::file", "../VB.vbproj::file", "..::directory"}
            Dim page As String = Text(client, "MultiAFForm.aspx?action=" & HttpUtility.UrlEncode(action))
            Assert.Contains("action=inside.txt::file", page)
            Assert.DoesNotContain("VB.vbproj", page)
        Next
    End Sub

    <Fact>
    Public Sub FoldersAreListedAndTheRootLinkGoesBack()
        Dim client As HttpClient = Site.NewSession()
        Text(client, "MultiAFForm.aspx")
        Upload(client, "top.txt")
        Directory.CreateDirectory(Path.Combine(UploadDir, "sub"))
        File.WriteAllText(Path.Combine(UploadDir, "sub", "inner.txt"), "inner")
        Dim page As String = Text(client, "MultiAFForm.aspx?action=sub::directory")
        Assert.Contains("action=inner.txt::file", page)
        ' top.txt missing shows that the listing moved into sub rather than adding sub's files to
        ' the root.
        Assert.DoesNotContain("top.txt", page)
        ' The bare name inner.txt resolves against sub, so the session keeps the current folder
        ' between requests.
        Assert.Equal("inner", Text(client, "MultiAFForm.aspx?action=inner.txt::file"))
        page = Text(client, "MultiAFForm.aspx?action=ROOT::root")
        Assert.Contains("action=sub::directory", page)
        Assert.Contains("action=top.txt::file", page)
    End Sub

    <Fact>
    Public Sub ZipHoldsTheFolderFilesAndIsListed()
        ' The folder is emptied first so that the zip can only hold this test's two files.
        If Directory.Exists(UploadDir) Then Directory.Delete(UploadDir, True)
        Dim client As HttpClient = Site.NewSession()
        Text(client, "MultiAFForm.aspx")
        Upload(client, "a.txt", "b.txt")
        Dim response As HttpResponseMessage = client.GetAsync("MultiAFForm.aspx?action=zip::root").Result
        Assert.Equal("/MultiAFForm.aspx", response.RequestMessage.RequestUri.PathAndQuery)
        Assert.Contains("action=myzip.zip::file", response.Content.ReadAsStringAsync().Result)
        Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(UploadDir, "myzip.zip"))
            ' The entries are sorted because their order is not checked, and myzip.zip is absent
            ' from its own entries.
            Assert.Equal({"a.txt", "b.txt"}, zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
            Assert.Equal("text of a.txt", New StreamReader(zip.GetEntry("a.txt").Open()).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub MultiAFFormJVMListsUploadsDownloadsAndZipsOnItself()
        If Directory.Exists(UploadDir) Then Directory.Delete(UploadDir, True)
        Dim client As HttpClient = Site.NewSession()
        Assert.DoesNotContain("DataGrid1", Text(client, "MultiAFFormJVM.aspx"))
        Dim response As HttpResponseMessage = Upload(client, "jvm.txt")
        Assert.Equal("/MultiAFFormJVM.aspx?action=uploadDir::root", response.RequestMessage.RequestUri.PathAndQuery)
        Assert.Contains("href=""MultiAFFormJVM.aspx?action=jvm.txt::file""", response.Content.ReadAsStringAsync().Result)
        Assert.Equal("text of jvm.txt", Text(client, "MultiAFFormJVM.aspx?action=jvm.txt::file"))
        response = client.GetAsync("MultiAFFormJVM.aspx?action=zip::root").Result
        Assert.Equal("/MultiAFFormJVM.aspx", response.RequestMessage.RequestUri.PathAndQuery)
        ' A fresh session lists myzip.zip, so the zip was written into the upload folder and not
        ' kept in session state.
        Assert.Contains("action=myzip.zip::file", Text(Site.NewSession(), "MultiAFFormJVM.aspx"))
    End Sub

    <Fact>
    Public Sub CreateDataSourceViewsTheUploadFolderFiles()
        Directory.CreateDirectory(UploadDir)
        File.WriteAllText(Path.Combine(UploadDir, "view.html"), "12345")
        Dim page As New VB.MultiAFForm()
        ' These set the application's physical and virtual paths in the test's own AppDomain,
        ' where no host has set them, so the HttpContext built next points at src without a
        ' server.
        AppDomain.CurrentDomain.SetData(".appPath", Site.Src & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("MultiAFForm.aspx", "", TextWriter.Null))
        Dim view As DataView = page.CreateDataSource()
        view.RowFilter = "[File Name] = 'view.html'"
        ' The row holds the name, the size in bytes (5 for "12345") and the MIME type found from
        ' the extension.
        Assert.Equal({"view.html", 5, "text/html"}, view(0).Row.ItemArray)
    End Sub

    <Fact>
    Public Sub UploadArchiveAddsEachFileToTheZip()
        Dim zipFile As String = Path.Combine(Site.Src, "c:", "Briefcase", "asft.zip")
        ' The zip is deleted first so that it holds only this test's two entries.
        If File.Exists(zipFile) Then File.Delete(zipFile)
        Dim client As HttpClient = Site.NewSession()
        For Each name As String In {"first.txt", "second.txt"}
            Dim response As HttpResponseMessage = client.PostAsync("UploadArchive.aspx?ACTION=post", Site.FileForm(name, "text of " & name)).Result
            Assert.Equal("/AFArchive.aspx", response.RequestMessage.RequestUri.PathAndQuery)
        Next
        Assert.Equal("/AFArchive.aspx", client.GetAsync("UploadArchive.aspx?ACTION=list").Result.RequestMessage.RequestUri.PathAndQuery)
        Using zip As ZipArchive = IO.Compression.ZipFile.OpenRead(zipFile)
            Assert.Equal({"first.txt", "second.txt"}, zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        End Using
    End Sub
End Class
