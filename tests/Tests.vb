Imports System.IO
Imports System.Net
Imports SHDocVw

' Windows and the default proxy are shared by all tests, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HttpTests
    ''' <summary>
    ''' Starts a listener on a free port of this machine that answers each of count requests with
    ''' the given status and the body "reply", and hands back what arrived; with anyHost, as a proxy.
    ''' </summary>
    Friend Shared Function Answer(status As Integer, ByRef address As String, Optional anyHost As Boolean = False, Optional count As Integer = 1) As Task(Of List(Of (request As HttpListenerRequest, body As String)))
        ' Binding to port 0 lets the system pick a free loopback port; that socket is stopped at
        ' once so HttpListener can take the same port.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' address is ByRef so the caller has the URL before sending; the returned task completes
        ' only after count requests have arrived.
        address = "http://127.0.0.1:" & port & "/"
        Dim listener As New HttpListener
        ' The "+" prefix accepts any Host header, which a proxied request carries as its real
        ' target; UsageReporting relies on this.
        listener.Prefixes.Add(If(anyHost, "http://+:" & port & "/", address))
        listener.Start()
        ' GetContext blocks, so the loop runs on a pool thread; a caller reading Result waits
        ' until all count requests were answered and the listener stopped.
        Return Task.Run(Function()
                            Dim got As New List(Of (request As HttpListenerRequest, body As String))
                            For i = 1 To count
                                Dim context = listener.GetContext()
                                got.Add((context.Request, New StreamReader(context.Request.InputStream).ReadToEnd()))
                                context.Response.StatusCode = status
                                ' Mono's listener writes a stray answer on a kept-alive connection when it stops.
                                context.Response.KeepAlive = False
                                ' HttpCall checks that this header reaches
                                ' cBrowser.responseHeaders.
                                context.Response.Headers("X-Test") = "answered"
                                Dim bytes = Text.Encoding.UTF8.GetBytes("reply")
                                ' The length is set before writing, so "reply" goes out as exactly
                                ' 5 bytes.
                                context.Response.ContentLength64 = bytes.Length
                                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                context.Response.Close()
                            Next
                            listener.Stop()
                            Return got
                        End Function)
    End Function

    <Fact>
    Public Sub HttpCall()
        Dim address As String = Nothing
        ' Answering 201 instead of 200 shows that isOk is not limited to 200.
        Dim got = Answer(201, address)
        Dim b As New cBrowser
        ' With only a URL and a body, httpPost sends a form-urlencoded POST and returns the
        ' response text.
        Assert.Equal("reply", b.httpPost(address & "form", "a=1&b=2"))
        Assert.Equal("POST", got.Result(0).request.HttpMethod)
        Assert.Equal("application/x-www-form-urlencoded", got.Result(0).request.ContentType)
        Assert.Equal("a=1&b=2", got.Result(0).body)
        Assert.Equal(201, b.status)
        Assert.Equal("reply", b.Text)
        Assert.Contains("X-Test: answered", b.responseHeaders)
        Assert.True(b.isOk)
        Assert.Equal(address & "form", b.url)
    End Sub

    <Fact>
    Public Sub HttpCallJsonWithAuthorizationAndMethod()
        Dim address As String = Nothing
        Dim got = Answer(200, address)
        Dim b As New cBrowser
        ' True selects application/json, the fourth argument becomes the Authorization header and
        ' the sixth replaces POST as the method; the fifth keeps its default.
        b.httpPost(address, "{""a"":1}", True, "Bearer token", , "PUT")
        Assert.Equal("PUT", got.Result(0).request.HttpMethod)
        Assert.Equal("application/json", got.Result(0).request.ContentType)
        Assert.Equal("Bearer token", got.Result(0).request.Headers("Authorization"))
        Assert.Equal("{""a"":1}", got.Result(0).body)
    End Sub

    <Fact>
    Public Sub HttpErrorAnswerIsStoredAndNotOk()
        Dim address As String = Nothing
        Dim got = Answer(404, address)
        Dim b As New cBrowser
        b.httpPost(address, "a=1")
        ' The stub stores the 404 answer instead of throwing, so status and Text still hold it;
        ' isOk must then be False.
        got.Wait()
        Assert.Equal(404, b.status)
        Assert.Equal("reply", b.Text)
        Assert.False(b.isOk)
    End Sub
End Class

Public Class WindowTests
    <Fact>
    Public Sub BrowserWindow()
        ' Navigate returns the same cBrowser, so init and Navigate chain; the window is then shown
        ' with its address bar on.
        Dim b = New cBrowser().init().Navigate("http://127.0.0.1/page")
        Assert.Equal("http://127.0.0.1/page", b.url)
        Dim ie As InternetExplorer = b.browser
        Assert.True(ie.Visible And ie.AddressBar)
        b.tearDown()
        Assert.True(ie.IsDisposed)
        ' tearDown on a cBrowser that was never initialised must not throw.
        Call New cBrowser().tearDown()
    End Sub

    <Fact>
    Public Sub LockdownReturnsOnceTheWindowIsClosed()
        Dim b = New cBrowser().init()
        Dim shown As String = Nothing
        ' Navigate with True blocks until the window closes, so a Windows Forms timer, ticking
        ' inside that message loop, records the window's state and then closes it.
        Dim timer As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   Dim ie As InternetExplorer = b.browser
                                   shown = String.Join(" ", ie.AddressBar, ie.MenuBar, ie.Resizable, ie.Visible)
                                   ' kill closes the window, which lets the blocking Navigate
                                   ' return; "False False False True" means no address bar, no
                                   ' menu bar, not resizable, yet visible.
                                   b.kill()
                               End Sub
        b.Navigate("http://127.0.0.1/locked", True)
        Assert.Equal("False False False True", shown)
    End Sub

    <Fact>
    Public Sub ConsentDialogAnswers()
        ' While ShowDialog runs its modal loop, the timer clicks the button named cmbYes or cmbNo,
        ' and the dialog must return that answer and be hidden afterwards.
        For Each answer In {DialogResult.Yes, DialogResult.No}
            Dim f As New frmGA
            Dim timer As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler timer.Tick, Sub()
                                       timer.Stop()
                                       CType(f.Controls("cmb" & answer.ToString()), Button).PerformClick()
                                   End Sub
            Assert.Equal(answer, f.ShowDialog())
            Assert.False(f.Visible)
        Next
    End Sub

    <Fact>
    Public Sub ConsentDialogLinksOpenTheirPages()
        Dim f As New frmGA
        f.Show()
        ' OnClick is protected, so it is invoked through reflection to act as a click on each link
        ' label.
        Dim click = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        click.Invoke(f.Controls("lblGALink"), {EventArgs.Empty})
        click.Invoke(f.Controls("lblPrivacyLink"), {EventArgs.Empty})
        ' Each link opens its own InternetExplorer window, listed among the open forms in opening
        ' order; the stub puts the URL in the window title.
        Dim opened = Application.OpenForms.OfType(Of InternetExplorer).ToList()
        Assert.Equal(2, opened.Count)
        Assert.Contains("/analytics/terms/", opened(0).Text)
        Assert.Equal("http://127.0.0.1/privacy.html", opened(1).Text)
        ' Quit on a visible window closes it, which raises OnQuit through FormClosed.
        opened.ForEach(Sub(ie) ie.Quit())
        f.Close()
    End Sub
End Class

Public Class UsageTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test and calls Dispose after it, so the proxy saved here
    ''' is restored after every test.
    ''' </summary>
    Private ReadOnly pProxy As IWebProxy = WebRequest.DefaultWebProxy

    <Fact>
    Public Sub UsageReporting()
        Dim address As String = Nothing
        ' Two hits are expected, the start and the end of the app view; with anyHost the listener
        ' serves as the proxy.
        Dim got = HttpTests.Answer(200, address, True, 2)
        WebRequest.DefaultWebProxy = New WebProxy(address)
        Dim measure As New cUAMeasure
        measure.postAppView("Main").postAppKill().tearDown()
        Dim start = got.Result(0), ending = got.Result(1)
        Assert.Equal("POST", start.request.HttpMethod)
        ' Through a proxy, RawUrl is the absolute target URL; UA-TEST-1 is the UACode from this
        ' test project's appSettings.
        Assert.Equal("http://www.google-analytics.com/collect", start.request.RawUrl)
        Assert.Equal({"v=1", "tid=UA-TEST-1", "cid=" & UA.getUserHash(), "t=appview", "an=" & UA.getName(),
                      "av=" & UA.getVersion(), "cd=Main", "sc=start"}, start.body.Split("&"c))
        ' The end hit must match the start hit except that sc=start becomes sc=end.
        Assert.Equal(start.body.Replace("sc=start", "sc=end"), ending.body)
        ' tearDown leaves browser as Nothing.
        Assert.Null(measure.browser)
    End Sub

    <Fact>
    Public Sub UnreachableEndpointSwitchesTrackingOff()
        ' Port 1 on loopback refuses connections, so postAppView's send fails.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1/")
        Dim measure As New cUAMeasure
        ' Had postAppKill sent anything, the refused connection would throw here.
        measure.postAppView("Main").postAppKill()
        ' Status 0 shows that no answer was ever stored.
        Assert.Equal(0, measure.browser.status)
    End Sub

    ''' <summary>
    ''' Restoring the proxy keeps later tests from being routed through a listener that has already
    ''' stopped or is unreachable.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebRequest.DefaultWebProxy = pProxy
    End Sub
End Class
