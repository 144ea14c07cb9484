' Stand-in for the licence/activation web service, which can't be had: it serves SubcribeApplication,
' CheckVersion and ClaimVoucher (SOAP 1.1) on 127.0.0.1 at the port given on its command line, at the
' path /BririliaSoftwareNetwork.asmx (404 elsewhere), reads each request and always refuses it.
' Start: mono LicenceServer.exe 8090
Imports System.Linq
Imports System.Net
Imports System.Xml

Public Module LicenceServer

    Public Const ServicePath As String = "/BririliaSoftwareNetwork.asmx"

    Sub Main(ByVal args As String())
        Start(Integer.Parse(args(0)))
        Console.WriteLine("Refusing every request at http://127.0.0.1:" & args(0) & ServicePath)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(Sub() Serve(listener)) With {.IsBackground = True}
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener)
        Do While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Return
            End Try
            Using response As HttpListenerResponse = context.Response
                If Not context.Request.Url.AbsolutePath.Equals(ServicePath, StringComparison.OrdinalIgnoreCase) Then
                    response.StatusCode = 404
                    Continue Do
                End If
                Dim request As New XmlDocument
                request.Load(context.Request.InputStream)
                Dim operation As XmlElement = CType(request.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")(0).FirstChild, XmlElement)
                Dim serial As String = ""
                For Each field As XmlElement In operation.ChildNodes.OfType(Of XmlElement)()
                    If field.LocalName.Equals("serial", StringComparison.OrdinalIgnoreCase) Then serial = field.InnerText
                Next
                Dim answer As String = operation.LocalName & " refused for serial " & serial & ": this licence server activates nothing"
                Console.WriteLine(answer)
                Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                    "<" & operation.LocalName & "Response xmlns=""" & operation.NamespaceURI & """><" & operation.LocalName & "Result>" & System.Security.SecurityElement.Escape(answer) &
                    "</" & operation.LocalName & "Result></" & operation.LocalName & "Response></soap:Body></soap:Envelope>"
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                response.ContentType = "text/xml; charset=utf-8"
                response.OutputStream.Write(bytes, 0, bytes.Length)
            End Using
        Loop
    End Sub

End Module
