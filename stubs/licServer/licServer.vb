' Stands in for the licence server that melroVel's licMgr.soap_server_service calls, which can't be had:
' it answers the SOAP 1.1 request license_soap_activate(licensekey, machinecode, sku) on 127.0.0.1 and
' refuses every key (its result is never 1, which would mean activated).
' Run: mono licServer.exe [port] (default 8731), then point the setting melroVel_licMgr_soap_server_service
' in melroVel.exe.config at http://127.0.0.1:8731/services.asmx.
Imports System.Net

Public Module licServer
    Public Const DefaultPort As Integer = 8731
    ''' <summary>The only answer this stand-in gives: not 1, so not activated.</summary>
    Public Const Refused As Integer = 0
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const ServiceNs As String = "http://tempuri.org/"

    ''' <summary>licensekey, machinecode and sku of the last license_soap_activate asked.</summary>
    Public LastRequest As String()

    Public Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), DefaultPort)
        Start(port)
        Console.WriteLine("licServer: http://127.0.0.1:" & port & "/services.asmx refuses every licence key; stop it with Ctrl+C.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Listens on 127.0.0.1:port and answers on a background thread until the listener is stopped.</summary>
    Public Function Start(ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim serving As New Threading.Thread(Sub() Serve(listener))
        serving.IsBackground = True
        serving.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener)
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception When Not listener.IsListening
                Return
            End Try
            Answer(context)
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As New XmlDocument
        Dim soapCall As XmlElement = Nothing
        Try
            request.Load(context.Request.InputStream)
            soapCall = CType(request.DocumentElement("Body", SoapNs).FirstChild, XmlElement)
        Catch ex As Exception
        End Try
        Dim body As String
        If soapCall IsNot Nothing AndAlso soapCall.LocalName = "license_soap_activate" AndAlso soapCall.NamespaceURI = ServiceNs Then
            LastRequest = New String() {soapCall("licensekey", ServiceNs)?.InnerText, soapCall("machinecode", ServiceNs)?.InnerText, soapCall("sku", ServiceNs)?.InnerText}
            Console.WriteLine("license_soap_activate(" & String.Join(", ", LastRequest) & ") -> " & Refused)
            context.Response.StatusCode = 200
            body = "<license_soap_activateResponse xmlns=""" & ServiceNs & """><license_soap_activateResult>" & Refused & "</license_soap_activateResult></license_soap_activateResponse>"
        Else
            context.Response.StatusCode = 500
            body = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>Only license_soap_activate is answered here.</faultstring></soap:Fault>"
        End If
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapNs & """><soap:Body>" & body & "</soap:Body></soap:Envelope>")
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
