Imports NUnit.Framework
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the host (host/start.sh) on a copy of a web root with a fresh database, and talks to it as a browser
''' would: GET, and post back with the page's hidden fields.
''' </summary>
Public Class WebSite
    Public Shared ReadOnly RepoRoot As String = IO.Path.GetFullPath(IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "..", ".."))
    Private ReadOnly _port As Integer
    Private ReadOnly _run As String
    Private ReadOnly _cookies As New CookieContainer()
    Public Property LastUrl As String
    ''' <summary>What the page's master puts before the names of its controls.</summary>
    Public Property FieldPrefix As String = "ctl00$ContentPlaceHolder1$"

    Public Sub New(webRoot As String, port As Integer)
        _port = port
        _run = "/tmp/proofs-test-" & port
        Dim web = IO.Path.Combine(_run, "web")
        If IO.Directory.Exists(_run) Then Shell("bash", "-c ""chmod -R u+w '" & _run & "'; rm -rf '" & _run & "'""")
        Shell("bash", "-c ""mkdir -p '" & web & "' && cp -r '" & webRoot & "/.' '" & web & "' && rm -f '" & web & "/App_Data/Shop.db'""")
        Dim env = "NO_BUILD=1 WEB='" & web & "' RUN='" & _run & "' PORT=" & port & " FASTCGI_PORT=" & (port + 1000) & ""
        Shell("bash", "-c """ & env & " bash '" & RepoRoot & "/host/start.sh'""")
    End Sub

    Public Sub [Stop]()
        Shell("bash", "-c ""RUN='" & _run & "' bash '" & RepoRoot & "/host/stop.sh'""")
    End Sub

    Private Shared Sub Shell(file As String, args As String)
        Using p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False})
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(file & " " & args & " exited with " & p.ExitCode)
        End Using
    End Sub

    Private Function Send(path As String, form As String) As String
        Dim request = CType(WebRequest.Create("http://127.0.0.1:" & _port & "/" & path), HttpWebRequest)
        request.CookieContainer = _cookies
        request.Timeout = 120000
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using w As New IO.StreamWriter(request.GetRequestStream())
                w.Write(form)
            End Using
        End If
        Using response = CType(request.GetResponse(), HttpWebResponse), reader As New IO.StreamReader(response.GetResponseStream())
            LastUrl = response.ResponseUri.PathAndQuery
            Dim html = reader.ReadToEnd()
            If html.Contains("Server Error") Then Throw New Exception(html)
            Return html
        End Using
    End Function

    Public Function [Get](path As String) As String
        ' The first request of a page compiles it; give the host time to come up.
        For attempt = 1 To 30
            Try
                Return Send(path, Nothing)
            Catch ex As WebException When attempt < 30 AndAlso (ex.Response Is Nothing OrElse CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.BadGateway)
                Threading.Thread.Sleep(1000)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts the page back with its hidden fields, the named fields (names without the master's prefix) and,
    ''' when target is given, that control as the event target.
    ''' </summary>
    Public Function Post(path As String, html As String, fields As Dictionary(Of String, String), Optional target As String = "") As String
        Dim values As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            values(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        values("__EVENTTARGET") = If(target = "", "", FieldPrefix & target)
        For Each f In fields
            values(FieldPrefix & f.Key) = f.Value
        Next
        Return Send(path, String.Join("&", values.Select(Function(v) WebUtility.UrlEncode(v.Key) & "=" & WebUtility.UrlEncode(v.Value))))
    End Function

    ''' <summary>
    ''' The text of each data row of a grid, cells joined by "|".
    ''' </summary>
    Public Shared Function Rows(html As String, gridId As String) As List(Of String)
        Dim table = Regex.Match(html, "<table[^>]*id=""[^""]*" & gridId & """.*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(table, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).Skip(1).
            Select(Function(r) String.Join("|", Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).
                Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim))).ToList
    End Function
End Class
