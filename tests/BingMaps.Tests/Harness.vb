' BingMap's UseGoogle, UseNewLine and InfoBoxes are Shared: the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' How the tests reach the code: a page run in this process, the site that run.sh serves, and
''' headless chromium pointed at that server for the map hosts.
''' </summary>
Public Module Harness

    ''' <summary>
    ''' A page with a head and a form holding the given controls. The form does not register itself
    ''' with the page, which outside a web host would ask the host for the browser's capabilities;
    ''' it still renders the registered scripts and the startup scripts.
    ''' </summary>
    Private Class HostPage
        Inherits Page
        Public Content As Control()

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Controls.Add(New HtmlControls.HtmlHead())
            Dim form As New QuietForm With {.ID = "form1"}
            Controls.Add(form)
            For Each c As Control In Content
                form.Controls.Add(c)
            Next
        End Sub
    End Class

    Private Class QuietForm
        Inherits HtmlControls.HtmlForm
        Protected Overrides Sub OnInit(e As EventArgs)
        End Sub
    End Class

    ''' <summary>Runs a page holding the controls through its lifecycle and returns its HTML.</summary>
    Public Function RenderPage(ParamArray content() As Control) As String
        Dim output As New StringWriter
        Dim page As New HostPage With {.Content = content}
        page.ProcessRequest(New HttpContext(New HttpRequest("Map.aspx", "http://localhost/Map.aspx", ""), New HttpResponse(output)))
        Return output.ToString()
    End Function

    ''' <summary>The message of what stopped a page from rendering.</summary>
    Public Function RenderError(ParamArray content() As Control) As String
        Return Assert.ThrowsAny(Of Exception)(Sub() RenderPage(content)).GetBaseException().Message
    End Function

    Public ReadOnly Property SiteUrl As String
        Get
            Return If(Environment.GetEnvironmentVariable("BINGMAPS_URL"), "http://127.0.0.1:8080")
        End Get
    End Property

    Public Function HttpGet(path As String) As String
        Using client As New WebClient
            Return client.DownloadString(SiteUrl & path)
        End Using
    End Function

    Public Function HttpPost(path As String, fields As NameValueCollection) As String
        Using client As New WebClient
            Return Text.Encoding.UTF8.GetString(client.UploadValues(SiteUrl & path, fields))
        End Using
    End Function

    ''' <summary>A hidden field's value in a page's HTML.</summary>
    Public Function HiddenField(html As String, name As String) As String
        Return Regex.Match(html, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value
    End Function

    ''' <summary>
    ''' Opens the address in headless chromium, with the map hosts sent to run.sh's server over HTTPS
    ''' (whose certificate it takes), and returns the page's DOM once its scripts have run.
    ''' </summary>
    Public Function Chromium(url As String) As String
        Dim port As String = If(Environment.GetEnvironmentVariable("BINGMAPS_TLS_PORT"), "8443")
        Dim profile As String = Path.Combine(Path.GetTempPath(), "chromium-" & Guid.NewGuid().ToString("N"))
        Dim rules As String = String.Join(", ", {"ecn.dev.virtualearth.net", "maps.google.com", "ajax.aspnetcdn.com"}.Select(Function(h) "MAP " & h & " 127.0.0.1:" & port))
        Dim start As New ProcessStartInfo("chromium", String.Join(" ", {
            "--headless", "--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run",
            "--disable-background-networking", "--disable-component-update", "--disable-sync", "--ignore-certificate-errors",
            "--user-data-dir=" & profile, "--host-resolver-rules=""" & rules & """",
            "--virtual-time-budget=3000", "--dump-dom", """" & url & """"})) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Try
            Using browser As Process = Process.Start(start)
                browser.BeginErrorReadLine()
                Dim dom As String = browser.StandardOutput.ReadToEnd()
                browser.WaitForExit()
                Return dom
            End Using
        Finally
            Directory.Delete(profile, True)
        End Try
    End Function

    ''' <summary>What a test page's script saw (tests/TestSite): the body's data-report attribute.</summary>
    Public Function Report(dom As String) As String
        Return Regex.Match(dom, "data-report=""([^""]*)""").Groups(1).Value
    End Function
End Module
