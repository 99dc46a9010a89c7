Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Xunit

' Starts the site with the README's start command for the tests, and stops it after them.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The folder four levels above the test binaries is taken as the root that holds start.sh and
    ''' src.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Shared ReadOnly Src As String = Path.Combine(Root, "src")
    ''' <summary>
    ''' The PORT variable, or 8090 when it is unset, is used here and is also handed to start.sh, so
    ''' the tests and the server agree on the port.
    ''' </summary>
    Public Shared ReadOnly Url As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8090") & "/"
    Private server As Process

    Public Sub New()
        Dim start As New ProcessStartInfo("sh", Path.Combine(Root, "start.sh")) With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = New Uri(Url).Port.ToString()
        server = Process.Start(start)
        ' The site is polled up to 120 times, 500 ms apart (about a minute); a refused connection
        ' surfaces through .Result as an AggregateException, which is ignored.
        For i As Integer = 1 To 120
            Try
                If NewSession().GetAsync("WebForm1.aspx").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("the site did not start")
    End Sub

    ' A client with its own cookies, that is, its own ASP.NET session.
    Public Shared Function NewSession(Optional ByVal followRedirects As Boolean = True) As HttpClient
        ' Turning automatic redirects off lets a test see the page's own response instead of the
        ' page it redirects to.
        Dim handler As New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = followRedirects}
        Return New HttpClient(handler) With {.BaseAddress = New Uri(Url)}
    End Function

    Public Shared Function FileForm(ByVal name As String, ByVal text As String, Optional ByVal title As String = Nothing) As MultipartFormDataContent
        Dim form As New MultipartFormDataContent
        Dim file As New ByteArrayContent(System.Text.Encoding.UTF8.GetBytes(text))
        file.Headers.ContentType = New Headers.MediaTypeHeaderValue("text/plain")
        form.Add(file, "FILE", name)
        ' A title of Nothing leaves the TITLE field out entirely, while "" sends it empty.
        If title IsNot Nothing Then form.Add(New StringContent(title), "TITLE")
        Return form
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill goes to the sh process started above; the wait then blocks until it exits.
        Process.Start("kill", server.Id.ToString()).WaitForExit()
        server.WaitForExit()
    End Sub
End Class

''' <summary>
''' This binds the "site" name to the Site fixture, so one instance is built before the first test
''' in the collection and disposed after the last.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
