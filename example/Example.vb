' The shortest caller of SoapClient. Example.exe URL ACTION REQUEST_FILE posts the file's request
' to URL with that action and prints the reply; Example.exe URL prints the file read from URL.
Module Example
    Sub Main(ByVal args() As String)
        Dim client As New SoapClient
        If args.Length = 1 Then
            Console.WriteLine(client.readFileHTTP(args(0)))
        Else
            client.URL = args(0)
            Console.WriteLine(client.send(IO.File.ReadAllText(args(2)), args(1)))
        End If
    End Sub
End Module
