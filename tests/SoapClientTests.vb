' Runs SoapClient against an HttpListener on this machine that stands in for the service or the
' proxy. The tests share one class, so those that set http_proxy never run beside the others.
Public Class SoapClientTests
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Private ReadOnly port As Integer
    Private ReadOnly local As String
    ''' <summary>
    ''' The Serve loop's background thread writes last and lastBody, and the test reads them once
    ''' send returns. last stays Nothing until the listener receives a request.
    ''' </summary>
    Private last As HttpListenerRequest
    Private lastBody As String

    Public Sub New()
        ' Port 0 asks the system for a free loopback port. The probe is stopped at once, so the
        ' HttpListener can take that number for every host.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' local carries no trailing slash, so tests append "/svc" or a file path to it.
        local = "http://127.0.0.1:" & port
        ' Mono answers 400 to a proxy-form request unless the prefix takes every host.
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
        ' xUnit builds and disposes a new instance for each test, so clearing http_proxy here
        ' keeps one test's proxy setting from reaching the next test.
        Environment.SetEnvironmentVariable("http_proxy", Nothing)
    End Sub

    ' Keeps each request and answers it with what answer returns, until the test ends.
    Private Sub Serve(ByVal answer As Func(Of HttpListenerContext, String))
        Task.Run(Sub()
                     While True
                         Dim ctx = listener.GetContext()
                         last = ctx.Request
                         lastBody = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
                         ' answer runs before any byte is written, so a StatusCode it sets, such
                         ' as 500 or 404, still reaches the client.
                         Dim reply = Text.Encoding.UTF8.GetBytes(answer(ctx))
                         ' Setting the length before writing sends the reply with a fixed length
                         ' rather than chunked.
                         ctx.Response.ContentLength64 = reply.Length
                         ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                         ctx.Response.Close()
                     End While
                 End Sub)
    End Sub

    <Fact>
    Public Sub SendPostsTheRequestInASoapEnvelope()
        ' The reply contains newlines and indentation, and the expected
        ' "<reply><ok>1</ok></reply>" shows that send must drop the whitespace between elements.
        Serve(Function(ctx) "<reply>" & vbLf & "  <ok>1</ok>" & vbLf & "</reply>")
        Dim client As New SoapClient With {.URL = local & "/svc"}

        Assert.Equal("<reply><ok>1</ok></reply>", client.send("<req><a>1</a></req>", "urn:act"))
        Assert.Equal("POST", last.HttpMethod)
        Assert.Equal("urn:act", last.Headers("SOAPAction"))
        Assert.Equal("text/xml; charset=""utf-8""", last.ContentType)
        Dim doc As New XmlDocument
        doc.LoadXml(lastBody)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
        ' The request element must arrive unchanged as the child of soap:Body in the SOAP envelope
        ' namespace.
        Assert.Equal("<req><a>1</a></req>", doc.SelectSingleNode("/soap:Envelope/soap:Body/req", ns).OuterXml)
    End Sub

    <Fact>
    Public Sub SendGoesThroughTheNamedProxy()
        Serve(Function(ctx) "<ok/>")
        Dim client As New SoapClient With {.URL = "http://soap.invalid/svc", .HasProxy = True,
            .useProxyAddress = True, .proxyAddress = "http://127.0.0.1", .proxyPort = port}

        ' "<ok />" with a space is how XmlDocument's OuterXml writes an empty element, so send is
        ' expected to reserialize the reply rather than return its raw text.
        Assert.Equal("<ok />", client.send("<req/>", "urn:act"))
        ' A RawUrl holding the full absolute URL means the request arrived in proxy form at the
        ' listener, so soap.invalid is never resolved.
        Assert.Equal("http://soap.invalid/svc", last.RawUrl)
    End Sub

    <Fact>
    Public Sub SendGoesThroughTheDefaultProxy()
        Serve(Function(ctx) "<ok/>")
        ' With only HasProxy set, send is expected to use the default proxy, which here is taken
        ' from http_proxy.
        Environment.SetEnvironmentVariable("http_proxy", local)
        Dim client As New SoapClient With {.URL = "http://soap.invalid/svc", .HasProxy = True}

        Assert.Equal("<ok />", client.send("<req/>", "urn:act"))
        Assert.Equal("http://soap.invalid/svc", last.RawUrl)
    End Sub

    ' Hands the test each request that send makes for http://creds.invalid/.
    Private Class Creator
        Implements IWebRequestCreate
        Public Shared Made As HttpWebRequest

        Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            ' CreateDefault bypasses the registered prefix and builds an ordinary HttpWebRequest.
            ' It is kept so the test can inspect the proxy that send set on it.
            Made = WebRequest.CreateDefault(uri)
            Return Made
        End Function
    End Class

    <Fact>
    Public Sub SendGivesTheProxyItsCredentials()
        Serve(Function(ctx) "<ok/>")
        WebRequest.RegisterPrefix("http://creds.invalid/", New Creator)
        ' Mono looks proxy credentials up by the request's URL and sends no loopback URL through a
        ' proxy, so the test reads them from the request, under the named proxy's address, which
        ' is not the default proxy's.
        Environment.SetEnvironmentVariable("http_proxy", "http://soap.invalid")
        Dim client As New SoapClient With {.URL = "http://creds.invalid/svc", .HasProxy = True,
            .useProxyAddress = True, .proxyAddress = "http://127.0.0.1", .proxyPort = port,
            .HasProxyAuth = True, .ProxyUID = "user", .ProxyPWD = "secret"}

        Assert.Equal("<ok />", client.send("<req/>", "urn:act"))
        Dim credential = Creator.Made.Proxy.Credentials.GetCredential(New Uri(local & "/"), "Basic")
        Assert.NotNull(credential)
        Assert.Equal("user:secret", credential.UserName & ":" & credential.Password)
    End Sub

    <Fact>
    Public Sub SendSpeaksTheChosenHttpVersion()
        Serve(Function(ctx) "<ok/>")
        ' "10" selects HTTP/1.0, and the listener reports the version from the request line it
        ' received.
        Dim client As New SoapClient With {.URL = local & "/svc", .HttpVer = "10"}

        client.send("<req/>", "urn:act")
        Assert.Equal(HttpVersion.Version10, last.ProtocolVersion)
    End Sub

    <Fact>
    Public Sub SendThrowsOnAMalformedRequestOrAnErrorStatus()
        Serve(Function(ctx)
                  ctx.Response.StatusCode = 500
                  Return ""
              End Function)
        Dim client As New SoapClient With {.URL = local & "/svc"}

        ' "<req>" is not well-formed XML, so XmlException must be thrown before anything is sent,
        ' and last still being Nothing confirms this.
        Assert.Throws(Of XmlException)(Function() client.send("<req>", "urn:act"))
        Assert.Null(last)
        ' The 500 set by answer must surface as a WebException rather than as an empty reply.
        Assert.Throws(Of WebException)(Function() client.send("<req/>", "urn:act"))
    End Sub

    <Fact>
    Public Sub ReadFileHttpReturnsTheBodyOrMinusOne()
        Serve(Function(ctx)
                  If ctx.Request.RawUrl = "/file.txt" Then Return "some text"
                  ctx.Response.StatusCode = 404
                  Return ""
              End Function)
        Dim client As New SoapClient

        Assert.Equal("some text", client.readFileHTTP(local & "/file.txt"))
        ' For a 404, readFileHTTP is expected to return the string "-1" instead of throwing.
        Assert.Equal("-1", client.readFileHTTP(local & "/missing.txt"))
    End Sub
End Class
