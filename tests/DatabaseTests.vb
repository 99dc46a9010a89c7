Imports System.IO
Imports System.Net.Http
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Tests in the "site" collection share one Site fixture, so they all run against the same started
''' server and never run in parallel with each other.
''' </summary>
<Collection("site")>
Public Class DatabaseTests

    ' The ARCHIVE rows after the given ID, each as ID, BLOB, FILENAME, MIMETYPE and TITLE.
    Private Shared Function RowsAfter(ByVal id As Long) As List(Of Object())
        Dim rows As New List(Of Object())
        ' Reads archive.mdb in src straight through SQLite, so the checks see what the page stored
        ' without going through the page itself.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(Site.Src, "archive.mdb"))
            connection.Open()
            Dim command As New SqliteCommand("SELECT ID, BLOB, FILENAME, MIMETYPE, TITLE FROM ARCHIVE WHERE ID > @id ORDER BY ID", connection)
            command.Parameters.AddWithValue("@id", id)
            Dim reader As SqliteDataReader = command.ExecuteReader()
            While reader.Read()
                ' row(4) has five slots, indices 0 to 4, one for each selected column; GetValues
                ' fills them in column order.
                Dim row(4) As Object
                reader.GetValues(row)
                rows.Add(row)
            End While
        End Using
        Return rows
    End Function

    Private Shared Function LastId() As Long
        ' With -1 as the bound, every row with a non-negative ID comes back, ordered by ID, so the
        ' last one has the highest ID; for example, IDs 3 and 7 give 7, and an empty table gives
        ' 0.
        Dim rows As List(Of Object()) = RowsAfter(-1)
        Return If(rows.Count = 0, 0, CLng(rows.Last()(0)))
    End Function

    Private Shared Function Post(ByVal name As String, ByVal text As String, ByVal title As String) As HttpResponseMessage
        ' Redirects are followed, so the response's RequestMessage carries the URI of the final
        ' page, not UploadDB.aspx.
        Return Site.NewSession().PostAsync("UploadDB.aspx?ACTION=POST", Site.FileForm(name, text, title)).Result
    End Function

    <Fact>
    Public Sub PostStoresEachFileAsARowAndAnEmptyTitleNothing()
        Dim before As Long = LastId()
        Assert.Equal("/AFDBase.aspx", Post("db1.txt", "first file", "First").RequestMessage.RequestUri.PathAndQuery)
        Post("db2.txt", "second file", "Second")
        ' The title here is "" rather than Nothing, so FileForm still sends an empty TITLE field,
        ' and the count of two below shows that this post adds no row.
        Post("db3.txt", "no title", "")
        Dim rows As List(Of Object()) = RowsAfter(before)
        Assert.Equal(2, rows.Count)
        ' Skip(1) drops the ID; the MIME type expected is the text/plain that FileForm puts on the
        ' file part.
        Assert.Equal({System.Text.Encoding.UTF8.GetBytes("first file"), "db1.txt", "text/plain", "First"}, rows(0).Skip(1))
        Assert.Equal({System.Text.Encoding.UTF8.GetBytes("second file"), "db2.txt", "text/plain", "Second"}, rows(1).Skip(1))
    End Sub

    <Fact>
    Public Sub BlobSendsTheRowInlineAndNothingOutsideTheTempFolder()
        Post("fetch.html", "<b>stored</b>", "Fetch")
        Dim response As HttpResponseMessage = Site.NewSession().GetAsync("UploadDB.aspx?ACTION=BLOB&FILE=fetch.html").Result
        ' GetValues may return several header values, so they are joined into one string before
        ' the comparison.
        Assert.Equal("inline; filename=fetch.html", String.Join("", response.Content.Headers.GetValues("Content-Disposition")))
        Assert.Equal("text/html", response.Content.Headers.ContentType.MediaType)
        Assert.Equal("<b>stored</b>", response.Content.ReadAsStringAsync().Result)
        ' Puts a file with other text in src's c:/briefcase folder, where a FILE value that climbs
        ' out with ../ could reach; the page is expected to redirect instead and not send this
        ' text.
        File.WriteAllText(Path.Combine(Site.Src, "c:", "briefcase", "fetch.html"), "outside")
        response = Site.NewSession().GetAsync("UploadDB.aspx?ACTION=BLOB&FILE=../fetch.html").Result
        Assert.Equal("/AFDBase.aspx", response.RequestMessage.RequestUri.PathAndQuery)
        Assert.DoesNotContain("outside", response.Content.ReadAsStringAsync().Result)
    End Sub
End Class
