Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols

''' <summary>
''' Client proxy of the RENBEDOR SOAP service (document/literal), in the form a web reference
''' generates. The address comes from the setting RENBEDORService_Url in SollaVo.exe.config, the
''' web proxy from the registry settings that GetProxydaten reads.
''' </summary>
<System.ComponentModel.DesignerCategory("code"), _
 WebServiceBinding(Name:="RENBEDORServiceSoap", [Namespace]:="http://tempuri.org/"), _
 SoapDocumentService(Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
Public Class RENBEDORService
    Inherits SoapHttpClientProtocol

    ''' <summary>
    ''' GetProxydaten must have run before this constructor: GetWebProxy reads the strSYSProxy*
    ''' globals once, here. While strSYSProxyServer is still empty, GetWebProxy hands back the
    ''' system's default proxy, and proxy settings read later never reach this instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The address is copied once, so every call of this instance goes to the URL the setting
        ' held at construction.
        Me.Url = My.Settings.RENBEDORService_Url
        Me.Proxy = GetWebProxy()
    End Sub

    ''' <summary>
    ''' The action string must match the server's. In the wrapped style each argument becomes a
    ''' child element of an UpdateStart element, in the order of the array, so the array must keep
    ''' the order of the parameters.
    ''' </summary>
    <SoapDocumentMethod("http://tempuri.org/UpdateStart")> _
    Public Function UpdateStart(ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String, ByVal dsClientInfo As DataSet) As UpdateWebServStart
        ' Invoke returns the deserialized reply with the return value at index 0. A SOAP fault
        ' comes back as a SoapException and a transport error as a WebException; no method of this
        ' class catches either, so both reach the caller.
        Return CType(Me.Invoke("UpdateStart", New Object() {strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey, dsClientInfo})(0), UpdateWebServStart)
    End Function

    <SoapDocumentMethod("http://tempuri.org/CheckSoftware")> _
    Public Function CheckSoftware(ByVal intSoftware As Integer) As Double
        ' The software number goes out as an int and the reply is read as an xs:double, so the
        ' CType only unboxes the Double that Invoke built.
        Return CType(Me.Invoke("CheckSoftware", New Object() {intSoftware})(0), Double)
    End Function

    <SoapDocumentMethod("http://tempuri.org/UpdateEnde")> _
    Public Sub UpdateEnde(ByVal strIDGUID As String, ByVal strErgebnis As String, ByVal strMeldung As String)
        ' The reply carries no value, yet Invoke still waits for it and throws on a fault, so a
        ' return means the server accepted the call.
        Me.Invoke("UpdateEnde", New Object() {strIDGUID, strErgebnis, strMeldung})
    End Sub

    <SoapDocumentMethod("http://tempuri.org/CheckLicenseZusatz")> _
    Public Function CheckLicenseZusatz(ByVal strName As String, ByVal strOrt As String, ByVal strLizenzkey As String) As LizenzWebDetail
        Return CType(Me.Invoke("CheckLicenseZusatz", New Object() {strName, strOrt, strLizenzkey})(0), LizenzWebDetail)
    End Function

    <SoapDocumentMethod("http://tempuri.org/ReAktivateLicense")> _
    Public Function ReAktivateLicense(ByVal strName As String, ByVal strOrt As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String) As LizenzWebDetail
        Return CType(Me.Invoke("ReAktivateLicense", New Object() {strName, strOrt, strLizenzkey, strRegistrierkey})(0), LizenzWebDetail)
    End Function

    <SoapDocumentMethod("http://tempuri.org/CheckLizenz")> _
    Public Function CheckLizenz(ByVal datStichdatum As DateTime, ByVal datLetztesStichdatum As DateTime, ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String) As CheckLizenzDetail
        ' Both DateTime values are serialized as xs:dateTime, so their Kind decides whether a
        ' time-zone offset is sent.
        Return CType(Me.Invoke("CheckLizenz", New Object() {datStichdatum, datLetztesStichdatum, strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey})(0), CheckLizenzDetail)
    End Function

    <SoapDocumentMethod("http://tempuri.org/CheckAppLizenz")> _
    Public Function CheckAppLizenz(ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String) As CheckAppLizenzDetail
        Return CType(Me.Invoke("CheckAppLizenz", New Object() {strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey})(0), CheckAppLizenzDetail)
    End Function

    <SoapDocumentMethod("http://tempuri.org/UpdateServerDaten")> _
    Public Function UpdateServerDaten(ByVal strIDProduktgruppe As String, ByVal datStichdatum As DateTime, ByVal datLetztesStichdatum As DateTime, ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String) As UpdateWebDetail
        Return CType(Me.Invoke("UpdateServerDaten", New Object() {strIDProduktgruppe, datStichdatum, datLetztesStichdatum, strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey})(0), UpdateWebDetail)
    End Function

    <SoapDocumentMethod("http://tempuri.org/UpdateWBDaten")> _
    Public Function UpdateWBDaten(ByVal strIDWoerterbuchProduktion As String, ByVal datStichdatum As DateTime, ByVal datLetztesStichdatum As DateTime, ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String, ByVal bolProduktionen As Boolean) As UpdateWebDetail
        Return CType(Me.Invoke("UpdateWBDaten", New Object() {strIDWoerterbuchProduktion, datStichdatum, datLetztesStichdatum, strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey, bolProduktionen})(0), UpdateWebDetail)
    End Function

End Class
