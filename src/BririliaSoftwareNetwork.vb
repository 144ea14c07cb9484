Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace com.bririlia.ecn

    ' Client of the licence web service (SOAP 1.1, document/literal). Callers set Url before each call.
    <WebServiceBinding(Name:="BririliaSoftwareNetworkSoap", [Namespace]:=BririliaSoftwareNetwork.ServiceNamespace)> _
    Public Class BririliaSoftwareNetwork
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Namespace of the binding and of every request and response element. Each SOAPAction
        ''' below is this namespace followed directly by the operation name.
        ''' </summary>
        Public Const ServiceNamespace As String = "http://tempuri.org/"

        <SoapDocumentMethod(ServiceNamespace & "SubcribeApplication", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace)> _
        Public Function SubcribeApplication(ByVal Email As String, ByVal Serial As String, ByVal TipeLisensi As String, ByVal Salt As String, ByVal Hash As String) As String
            ' Invoke sends the five arguments, in this order, as child elements of the request
            ' body and returns the response's out values. Element 0 is the operation's result
            ' string, which CStr passes on unchanged.
            Return CStr(Me.Invoke("SubcribeApplication", New Object() {Email, Serial, TipeLisensi, Salt, Hash})(0))
        End Function

        <SoapDocumentMethod(ServiceNamespace & "CheckVersion", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace)> _
        Public Function CheckVersion(ByVal Serial As String, ByVal Activation As String, ByVal User As String, ByVal Company As String, ByVal Doc As String, ByVal WorkStation As String, ByVal AppVersion As String, ByVal AppBuild As String, ByVal Salt As String, ByVal Hash As String) As String
            ' The ten arguments go out in this order, and the result is read the same way as in
            ' SubcribeApplication.
            Return CStr(Me.Invoke("CheckVersion", New Object() {Serial, Activation, User, Company, Doc, WorkStation, AppVersion, AppBuild, Salt, Hash})(0))
        End Function

        <SoapDocumentMethod(ServiceNamespace & "ClaimVoucher", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace)> _
        Public Function ClaimVoucher(ByVal voucherid As String, ByVal serial As String, ByVal timestamp As String) As String
            ' As with the other operations, a SOAP fault or HTTP failure comes out of Invoke as an
            ' exception rather than as a returned string.
            Return CStr(Me.Invoke("ClaimVoucher", New Object() {voucherid, serial, timestamp})(0))
        End Function

    End Class

End Namespace
