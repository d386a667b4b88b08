' Client for a remote error-logging SOAP service that accepts one report string. The constructor
' sets the service address from an application setting, or from a fixed address when that setting
' is absent. ComposeErrorReport sends the string and blocks until the reply arrives.
' BeginComposeErrorReport and EndComposeErrorReport split the same call so the caller can keep
' working meanwhile, and each End call must receive the IAsyncResult returned by its own Begin
' call.
Option Strict Off
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ErrService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsErrorLogSoap", [Namespace]:="http://tempuri.org/EventsWebServices/Service1")>  _
    Public Class wsErrorLog
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("SyraBex.ErrService.wsErrorLog")
            ' Is binds more tightly than Not, so this reads as Not (urlSetting Is Nothing) and is
            ' true only when the key exists in configuration.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://intranet-server.example/eventswebservices/wserrorlog.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/EventsWebServices/Service1/ComposeErrorReport", RequestNamespace:="http://tempuri.org/EventsWebServices/Service1", ResponseNamespace:="http://tempuri.org/EventsWebServices/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ComposeErrorReport(ByVal ReportDetails As String) As Object
            ' Invoke serialises the argument, posts the request and returns the reply's values in
            ' order, with element 0 holding the function result; a SOAP fault is raised here as an
            ' exception.
            Dim results() As Object = Me.Invoke("ComposeErrorReport", New Object() {ReportDetails})
            Return results(0)
        End Function
        
        Public Function BeginComposeErrorReport(ByVal ReportDetails As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ComposeErrorReport", New Object() {ReportDetails}, callback, asyncState)
        End Function
        
        Public Function EndComposeErrorReport(ByVal asyncResult As System.IAsyncResult) As Object
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
    End Class
End Namespace
