Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports System.Collections
Imports System.Web

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
        Dim DebugTrack As Integer = ConfigurationSettings.AppSettings.Item("DebugTrack")

        If DebugTrack = 0 Then
            Dim objProjectInfo As New ProjectInfo
            Dim strApplicationName As String = ConfigurationSettings.AppSettings.Item("ApplicationName")
            Dim strBroswerInfo As String
            Dim strErrorPage As String
            Dim strIPAddress As String
            ' Under Negotiate authentication the user name is read from LOGON_USER, otherwise from
            ' AUTH_USER.
            If Request.ServerVariables("AUTH_TYPE") = "Negotiate" Then
                strIPAddress = Request.ServerVariables("REMOTE_ADDR") & " - User: " & Request.ServerVariables("LOGON_USER")
            Else
                strIPAddress = Request.ServerVariables("REMOTE_ADDR") & " - User: " & Request.ServerVariables("AUTH_USER")
            End If

            strBroswerInfo = Request.Browser.Type & " - " & Request.Browser.Version
            Dim strOperatingSystem As String = Request.Browser.Platform
            Dim strServerURL As String = Request.ServerVariables("LOCAL_ADDR")
            strErrorPage = Request.ServerVariables("SCRIPT_NAME")
            ' The GUID keys the entry in the shared table and is handed to the error viewer, so
            ' each error gets its own entry.
            Dim strErrorID As String = System.Guid.NewGuid.ToString
            Dim objException As New Exception
            ' GetBaseException gives the innermost exception, skipping the wrapper ASP.NET puts
            ' around unhandled page errors.
            objException = Server.GetLastError.GetBaseException

            Dim objDateFormat As New DateFormat
            objDateFormat.Region = CInt(ConfigurationSettings.AppSettings("Region"))
            Dim objUtilities1 As New utils1
            Dim objEventLog As New EventLog

            objEventLog.DateRecorded = objDateFormat.DisplayFormat(Date.Now)
            objEventLog.ApplicationName = objProjectInfo.Title
            objEventLog.ApplicationVersion = objProjectInfo.Version
            objEventLog.ProductName = objProjectInfo.Product
            objEventLog.CompanyName = objProjectInfo.Company
            objEventLog.CopyRight = objProjectInfo.Copyright
            objEventLog.ErrorPage = strErrorPage
            objEventLog.IPAddress = strIPAddress
            objEventLog.ServerURL = strServerURL
            objEventLog.BroswerInfo = strBroswerInfo
            objEventLog.OperatingSystem = strOperatingSystem
            objEventLog.Message = objUtilities1.ConvertToSpecialChars(objException.ToString)

            Dim objErrorLog As New Hashtable
            ' The existing table is reused so errors collect for the life of the application.
            ' Nothing here removes entries. The table is read and added to under the lock, so two
            ' errors at once neither replace it nor write to it together.
            Me.Application.Lock()
            If IsNothing(Application("System_Errors")) = False Then
                objErrorLog = Application("System_Errors")
            End If
            objErrorLog.Add(strErrorID, objEventLog)
            Me.Application.Item("System_Errors") = objErrorLog
            Me.Application.UnLock()

            ' The error must be cleared before redirecting, or ASP.NET renders its own error page
            ' instead.
            Server.ClearError()

            ' OpenError.aspx, at the application root, looks the entry up in System_Errors by this ErrorID.
            Response.Redirect("~/OpenError.aspx?ErrorID=" & strErrorID)
        End If
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends

    End Sub

End Class
