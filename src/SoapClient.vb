' Sends a SOAP request over HTTP and returns the reply. send parses the caller's XML, has
' buildEnvelope wrap its root element in a SOAP 1.1 envelope, posts it with a SOAPAction header
' and returns the response after parsing it as XML. The proxy and HTTP-version properties are read
' only while send builds each request, so they must be set before the call. readFileHTTP is a
' separate plain GET that returns a URL's body as text, using the process's default credentials.
Imports System.Net
Imports System.IO
Imports System.Xml

Public Class SoapClient
    ''' <summary>
    ''' SOAP 1.1 envelope namespace; buildEnvelope creates both Envelope and Body in it under the
    ''' "soap" prefix.
    ''' </summary>
    Private Const SOAP_NAMESPACE As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Private strURL As String
    ''' <summary>
    ''' bHasProxy gates every proxy setting: bHasProxyAuth and bUseProxyAddress are read only when
    ''' it is True.
    ''' </summary>
    Private bHasProxy As Boolean
    Private bHasProxyAuth As Boolean
    Private strProxyUID As String
    Private strProxyPWD As String
    ''' <summary>
    ''' A blank value leaves the request's default protocol version; "10" selects HTTP 1.0 and any
    ''' other non-blank value selects 1.1.
    ''' </summary>
    Private versionHTTP As String
    Private bUseProxyAddress As Boolean
    Private strProxyAddress As String
    ''' <summary>
    ''' Kept as text and joined after a colon to strProxyAddress to form the proxy URI, so the
    ''' address should carry the scheme and host but no port.
    ''' </summary>
    Private strProxyPort As String

    Public Property HasProxy() As Boolean
        Get
            Return bHasProxy
        End Get
        Set(ByVal Value As Boolean)
            bHasProxy = Value
        End Set
    End Property

    Public Property HasProxyAuth() As Boolean
        Get
            Return bHasProxyAuth
        End Get
        Set(ByVal Value As Boolean)
            bHasProxyAuth = Value
        End Set
    End Property

    Public Property ProxyUID() As String
        Get
            Return strProxyUID
        End Get
        Set(ByVal Value As String)
            strProxyUID = Value
        End Set
    End Property

    Public Property ProxyPWD() As String
        Get
            Return strProxyPWD
        End Get
        Set(ByVal Value As String)
            strProxyPWD = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return strURL
        End Get
        Set(ByVal Value As String)
            strURL = Value
        End Set
    End Property

    Public Property HttpVer() As String
        Get
            Return versionHTTP
        End Get
        Set(ByVal Value As String)
            versionHTTP = Value
        End Set
    End Property


    Public Property useProxyAddress() As Boolean
        Get
            Return bUseProxyAddress
        End Get
        Set(ByVal Value As Boolean)
            bUseProxyAddress = Value
        End Set
    End Property

    Public Property proxyAddress() As String
        Get
            Return strProxyAddress
        End Get
        Set(ByVal Value As String)
            strProxyAddress = Value
        End Set
    End Property

    Public Property proxyPort() As String
        Get
            Return strProxyPort
        End Get
        Set(ByVal Value As String)
            strProxyPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new document whose soap:Envelope holds one soap:Body containing a copy of data's
    ''' root element, with newline-and-space whitespace nodes for layout; data itself is left
    ''' unchanged.
    ''' </summary>
    Private Function buildEnvelope(ByVal data As XmlDocument) As XmlDocument
        Dim dataDoc As New XmlDocument
        Dim env As XmlElement
        Dim body As XmlElement

        env = dataDoc.CreateElement("soap", "Envelope", SOAP_NAMESPACE)
        env.AppendChild(dataDoc.CreateWhitespace(vbLf & " "))
        body = dataDoc.CreateElement("soap", "Body", SOAP_NAMESPACE)
        env.AppendChild(dataDoc.CreateWhitespace(vbLf & " "))
        env.AppendChild(body)
        body.AppendChild(dataDoc.CreateWhitespace(vbLf & " "))
        ' ImportNode with deep True copies the root and all its descendants into dataDoc, because
        ' a node owned by another document cannot be appended directly; anything outside the root
        ' element, such as the XML declaration, is not carried over.
        body.AppendChild(dataDoc.ImportNode(data.DocumentElement, True))
        body.AppendChild(dataDoc.CreateWhitespace(vbLf & " "))
        dataDoc.AppendChild(env)
        Return dataDoc
    End Function

    ''' <summary>
    ''' Posts strRequest, which must be one well-formed XML element tree, to URL with action as the
    ''' SOAPAction header, and returns the whole response envelope as a string; every error is
    ''' passed back to the caller.
    ''' </summary>
    Public Function send(ByVal strRequest As String, ByVal action As String) As String
        Dim webRequest As HttpWebRequest = HttpWebRequest.Create(URL)
        Dim webResponse As HttpWebResponse
        Dim resStream As Stream
        Dim sr As StreamReader
        Dim resDoc As XmlDocument
        Dim reqStream As Stream
        Dim reqDoc As XmlDocument

        Dim strProxyURL As String

        webRequest.Headers.Add("SOAPAction", action)
        webRequest.ContentType = "text/xml; charset=""utf-8"""
        webRequest.Method = "POST"

        If HasProxy = True Then
            If bUseProxyAddress = True Then
                Dim myWebProxy As WebProxy = New WebProxy()
                strProxyURL = strProxyAddress & ":" & strProxyPort
                myWebProxy.Address = New Uri(strProxyURL)
                webRequest.Proxy = myWebProxy
                myWebProxy = Nothing
            Else
                ' GetDefaultProxy yields a WebProxy built from the system settings, which keeps
                ' the WebProxy casts below valid on this branch too.
                webRequest.Proxy = WebProxy.GetDefaultProxy
            End If

            If HasProxyAuth = True Then
                ' The same user and password are registered for every scheme under the address of
                ' the proxy in use, so whichever scheme the proxy asks for finds them. This needs
                ' that proxy to have an address.
                Dim PC As CredentialCache = New CredentialCache()
                'nella cache vado ad aggiungere le varie credenziali per url del sito di uscita
                'ogni volta che faccio una richiesta http tramite webRequest, prima di tutto vado a vedere se esiste chiesta autenticazione associata ad un uri del proxy
                PC.Add(CType(webRequest.Proxy, WebProxy).Address, "BASIC", New NetworkCredential(ProxyUID, ProxyPWD))                                                                                                   '//credenziali basic presenti
                PC.Add(CType(webRequest.Proxy, WebProxy).Address, "Digest", New NetworkCredential(ProxyUID, ProxyPWD))                                                                                                 '//credenziali digest presenti
                PC.Add(CType(webRequest.Proxy, WebProxy).Address, "NTLM", New NetworkCredential(ProxyUID, ProxyPWD))                                                                                                   '//credenziali NTLM presenti
                PC.Add(CType(webRequest.Proxy, WebProxy).Address, "Kerberos", New NetworkCredential(ProxyUID, ProxyPWD))                                                                                               '//credenziali Kerberos presenti
                PC.Add(CType(webRequest.Proxy, WebProxy).Address, "Negotiate", New NetworkCredential(ProxyUID, ProxyPWD))                                                                                             '//credenziali Negotiate presenti
                webRequest.Proxy.Credentials = PC                                                                                                      '//credenziali proxy settate
                PC = Nothing
            End If
        End If

        If Trim(HttpVer) <> "" Then
            ' Only the exact text "10" picks 1.0, so "1.0" or "1.1" both give HTTP 1.1.
            webRequest.ProtocolVersion = IIf(HttpVer = "10", HttpVersion.Version10, HttpVersion.Version11)
        End If
        Try
            reqDoc = New XmlDocument
            ' Parsing comes before GetRequestStream, so malformed XML raises XmlException before
            ' any connection opens; headers, proxy and version are all set above because they can
            ' no longer be changed once the request stream is obtained.
            reqDoc.LoadXml(strRequest)
            reqStream = webRequest.GetRequestStream

            Dim soapDoc As XmlDocument

            soapDoc = buildEnvelope(reqDoc)

            'connessione al web service remoto
            soapDoc.Save(reqStream)
            reqStream.Close()
            reqDoc = Nothing

            ' An HTTP error status, including the 500 that usually carries a SOAP fault, makes
            ' GetResponse throw WebException, leaving webResponse Nothing so the Finally block
            ' skips it.
            webResponse = webRequest.GetResponse()
            resStream = webResponse.GetResponseStream()
            sr = New StreamReader(resStream)
            resDoc = New XmlDocument
            ' The reply must be well-formed XML or XmlException is thrown; OuterXml returns the
            ' full envelope, not only the body contents.
            resDoc.LoadXml(sr.ReadToEnd())
            resStream.Close()
            sr.Close()

            Return resDoc.OuterXml
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs after the Return as well as after an exception, so the response is closed on
            ' both paths.
            If Not webResponse Is Nothing Then webResponse.Close()
        End Try
    End Function

    'url punta ad un file nel proprio dominio
    'lo legga e lo carichi come stringa
    Public Function readFileHTTP(ByVal URL As String)

        ' Sends a GET to URL with the current process's default network credentials and returns
        ' the response body read as text.
        Dim webRequest As HttpWebRequest = HttpWebRequest.Create(URL)
        webRequest.Credentials = CredentialCache.DefaultCredentials
        Try

            Dim webResponse As HttpWebResponse = webRequest.GetResponse

            Dim resStream As Stream = webResponse.GetResponseStream
            Dim sr As StreamReader = New StreamReader(resStream)

            Dim response As String = sr.ReadToEnd()
            resStream.Close()
            sr.Close()
            webResponse = Nothing
            webRequest = Nothing
            Return response
        Catch ex As Exception
            ' Any failure yields the string "-1", which a caller cannot tell apart from a file
            ' whose whole content is "-1".
            Return "-1"
        End Try

    End Function
End Class
