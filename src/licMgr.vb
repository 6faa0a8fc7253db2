Option Explicit On
Option Strict On

Namespace licMgr
    ''' <summary>The licence server's SOAP client, at the address of the setting melroVel_licMgr_soap_server_service.</summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="soap_server_serviceSoap", [Namespace]:="http://tempuri.org/")>
    Public Class soap_server_service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            Me.Url = My.Settings.melroVel_licMgr_soap_server_service
        End Sub

        ''' <summary>Asks the server to activate the key on the machine; 1 means activated.</summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/license_soap_activate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function license_soap_activate(ByVal licensekey As String, ByVal machinecode As String, ByVal sku As String) As Integer
            Dim results() As Object = Me.Invoke("license_soap_activate", New Object() {licensekey, machinecode, sku})
            Return CInt(results(0))
        End Function
    End Class
End Namespace
