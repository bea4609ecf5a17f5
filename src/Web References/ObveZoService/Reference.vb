Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols

Namespace ObveZoService

    ''' <summary>
    ''' Client of the update web service (SOAP, document/literal): tells whether an update is
    ''' waiting and hands out the token that names its download.
    ''' </summary>
    <WebServiceBinding(Name:="AutoUpdate_ServiceSoap", [Namespace]:="http://tempuri.org/")> _
    Public Class AutoUpdate_Service
        Inherits SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Me.Url = "http://updates.example/AutoUpdate_Service.asmx"
        End Sub

        ' Returns "<general>-<agent>", each part "NeedUpdate" when that update is waiting.
        <SoapDocumentMethod("http://tempuri.org/CheckUpdatev2", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function CheckUpdatev2(ByVal AgentCode As String, ByVal AppCode As String, ByVal ClientName As String, ByVal ClientID As String) As String
            Dim results() As Object = Me.Invoke("CheckUpdatev2", New Object() {AgentCode, AppCode, ClientName, ClientID})
            Return CType(results(0), String)
        End Function

        ' Returns the token that names the download of UpdateType, or "" when there is none.
        <SoapDocumentMethod("http://tempuri.org/GetUpdateToken", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function GetUpdateToken(ByVal AgentCode As String, ByVal IATACode As String, ByVal AppCode As String, ByVal UpdateType As String) As String
            Dim results() As Object = Me.Invoke("GetUpdateToken", New Object() {AgentCode, IATACode, AppCode, UpdateType})
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
