' Client for a remote employee-directory SOAP service, with one blocking method and a Begin/End
' pair for each remote operation. Every blocking method packs its arguments into an object array,
' passes it to Invoke under the operation's name and casts element 0 of the reply to the declared
' type. The Begin methods hand the same array to BeginInvoke, and the End methods finish the call
' with EndInvoke and apply the same cast. The constructor takes the service address from
' configuration before any call is made. ContactDetails is the record that GetEmployee returns;
' XML deserialisation fills it, not this code.
Option Strict Off
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace RalvibexEmployeeData
    
    ''' <summary>
    ''' The binding name and namespace decide which XML namespace request and reply elements are
    ''' written and read in, so they must agree with the service's own contract.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EmployeeDataSoap", [Namespace]:="RALVIBEX.EmployeeData")>  _
    Public Class EmployeeData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The address is read once, at construction, so a later change to the setting never alters
        ''' the Url of an instance that already exists.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("SyraBex.RalvibexEmployeeData.EmployeeData")
            ' True only when the key is present; an absent key returns Nothing and selects the
            ' fixed address below.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://intranet-server.example/wsgetemployeedata/getemployeedata.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' The first attribute argument is the SOAPAction header sent with the request, and the
        ''' wrapped style puts strSelect inside an element named after the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/SelectSQl", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SelectSQl(ByVal strSelect As String) As System.Data.DataSet
            ' strSelect is sent unchanged as one string; any work on it happens remotely, and this
            ' client only receives the resulting DataSet.
            Dim results() As Object = Me.Invoke("SelectSQl", New Object() {strSelect})
            ' CType raises InvalidCastException if the reply element is not a DataSet, and when
            ' results(0) is Nothing the method returns Nothing.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' The callback, if given, runs when the reply arrives; asyncState passes through untouched
        ''' to the IAsyncResult for the caller's own use.
        ''' </summary>
        Public Function BeginSelectSQl(ByVal strSelect As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SelectSQl", New Object() {strSelect}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits for the reply if it has not yet arrived, and network or SOAP failures
        ''' from the call surface here rather than in BeginSelectSQl.
        ''' </summary>
        Public Function EndSelectSQl(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/ExecuteNonquery", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteNonquery(ByVal strQuery As String) As Boolean
            ' Same pattern as SelectSQl, except that the reply is read as a Boolean.
            Dim results() As Object = Me.Invoke("ExecuteNonquery", New Object() {strQuery})
            ' Under Visual Basic conversion rules, CType on a Nothing reply gives False, so a
            ' missing value cannot be told apart from a real False answer.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginExecuteNonquery(ByVal strQuery As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteNonquery", New Object() {strQuery}, callback, asyncState)
        End Function
        
        Public Function EndExecuteNonquery(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/GetSimpleEmployeeList", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSimpleEmployeeList() As System.Data.DataSet
            ' New Object(-1) {} is an empty array: the operation takes no parameters, so the
            ' request carries only the operation element.
            Dim results() As Object = Me.Invoke("GetSimpleEmployeeList", New Object(-1) {})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetSimpleEmployeeList(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This also sends an empty argument array, and the only other arguments are the
            ' callback and the state.
            Return Me.BeginInvoke("GetSimpleEmployeeList", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetSimpleEmployeeList(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/IsImage", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsImage(ByVal ContactID As Integer) As Boolean
            ' ContactID is boxed into the argument array and written as an integer element; the
            ' reply is converted to Boolean in the same way as ExecuteNonquery's.
            Dim results() As Object = Me.Invoke("IsImage", New Object() {ContactID})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginIsImage(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("IsImage", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndIsImage(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/GetEmployee", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployee(ByVal RecordNo As Integer) As ContactDetails
            ' Unlike the other lookups, this reply is read into a ContactDetails object rather
            ' than a DataSet, so its element names must match that class's fields in its
            ' namespace.
            Dim results() As Object = Me.Invoke("GetEmployee", New Object() {RecordNo})
            ' A failed cast raises InvalidCastException, and a Nothing reply returns Nothing, so
            ' callers must test the result before reading its fields.
            Return CType(results(0),ContactDetails)
        End Function
        
        Public Function BeginGetEmployee(ByVal RecordNo As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployee", New Object() {RecordNo}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployee(ByVal asyncResult As System.IAsyncResult) As ContactDetails
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ContactDetails)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/GetEmployeeByID", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployeeByID(ByVal ContactID As Integer) As System.Data.DataSet
            ' This looks up by numeric ContactID and returns a DataSet, whereas GetEmployee
            ' returns a single typed record.
            Dim results() As Object = Me.Invoke("GetEmployeeByID", New Object() {ContactID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetEmployeeByID(ByVal ContactID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployeeByID", New Object() {ContactID}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployeeByID(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/GetEmployeeByEmpID", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployeeByEmpID(ByVal EmpID As String) As System.Data.DataSet
            ' EmpID is a String, unlike the Integer ContactID lookups, and is sent as text without
            ' conversion.
            Dim results() As Object = Me.Invoke("GetEmployeeByEmpID", New Object() {EmpID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetEmployeeByEmpID(ByVal EmpID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployeeByEmpID", New Object() {EmpID}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployeeByEmpID(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/GetEmployeeByUserName", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmployeeByUserName(ByVal UserName As String) As System.Data.DataSet
            ' Same DataSet pattern keyed by user name; GetUserRole takes the same argument but
            ' returns a single string.
            Dim results() As Object = Me.Invoke("GetEmployeeByUserName", New Object() {UserName})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetEmployeeByUserName(ByVal UserName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetEmployeeByUserName", New Object() {UserName}, callback, asyncState)
        End Function
        
        Public Function EndGetEmployeeByUserName(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("RALVIBEX.EmployeeData/GetUserRole", RequestNamespace:="RALVIBEX.EmployeeData", ResponseNamespace:="RALVIBEX.EmployeeData", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUserRole(ByVal UserName As String) As String
            Dim results() As Object = Me.Invoke("GetUserRole", New Object() {UserName})
            ' A Nothing reply yields Nothing rather than an empty string, so callers comparing the
            ' role must allow for that.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetUserRole(ByVal UserName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetUserRole", New Object() {UserName}, callback, asyncState)
        End Function
        
        Public Function EndGetUserRole(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
  
    ''' <summary>
    ''' The XmlType namespace must match the one used in replies, because the serialiser matches
    ''' elements by name within that namespace, and each public field maps to an element of the same
    ''' name.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="RALVIBEX.EmployeeData")>  _
    Public Class ContactDetails
        
        ''' <summary>
        ''' The value-type fields Status, ID and CompanyID stay False or 0 when their element is
        ''' missing from the reply, so absent data looks like a real False or 0.
        ''' </summary>
        Public Status As Boolean
        
        Public Notes As String
        
        Public Email As String
        
        Public Fax As String
        
        Public Pager As String
        
        Public Mobile As String
        
        Public Phone As String
        
        Public Alt As String
        
        Public Title As String
        
        Public DisplayName As String
        
        Public FirstName As String
        
        Public MiddleName As String
        
        Public Surname As String
        
        Public KnownAs As String
        
        Public Position As String
        
        Public Location As String
        
        Public Department As String
        
        Public Division As String
        
        Public Team As String
        
        ''' <summary>
        ''' ID and CompanyID are integers, so an element holding non-numeric text makes
        ''' deserialisation fail for the whole record.
        ''' </summary>
        Public ID As Integer
        
        Public CompanyID As Integer
    End Class
End Namespace
