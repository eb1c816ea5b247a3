' A stand-in for a SOAP web service and a web server's files, to try SoapClient on this machine; it
' is not a real service. SoapService.exe PORT FOLDER listens on http://127.0.0.1:PORT/ until stopped.
' A POST gets a SOAP envelope whose body holds a Reply element with the SOAPAction received and the
' element of the request's body; a GET gets the text of the file at that path under FOLDER.
Module SoapService
    Private Const SOAP_NAMESPACE As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Sub Main(ByVal args() As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim ctx = listener.GetContext()
            Dim body As String = ""
            If ctx.Request.HttpMethod = "POST" Then
                Try
                    body = answer(ctx.Request)
                    ctx.Response.ContentType = "text/xml"
                Catch ex As Exception
                    ctx.Response.StatusCode = 500
                End Try
            Else
                Dim path = IO.Path.Combine(args(1), ctx.Request.Url.AbsolutePath.TrimStart("/"c))
                If IO.File.Exists(path) Then body = IO.File.ReadAllText(path) Else ctx.Response.StatusCode = 404
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function answer(ByVal request As HttpListenerRequest) As String
        Dim envelope As New XmlDocument
        envelope.Load(request.InputStream)
        Dim ns As New XmlNamespaceManager(envelope.NameTable)
        ns.AddNamespace("soap", SOAP_NAMESPACE)
        Dim reply As New XmlDocument
        reply.LoadXml("<soap:Envelope xmlns:soap=""" & SOAP_NAMESPACE & """><soap:Body><Reply/></soap:Body></soap:Envelope>")
        Dim element As XmlElement = reply.SelectSingleNode("//Reply")
        element.SetAttribute("action", request.Headers("SOAPAction"))
        element.AppendChild(reply.ImportNode(envelope.SelectSingleNode("/soap:Envelope/soap:Body/*", ns), True))
        Return reply.OuterXml
    End Function
End Module
