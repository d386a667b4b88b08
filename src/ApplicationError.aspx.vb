Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Shows a stored error report picked by the ErrorID query value. When the user confirms, the
''' report is sent through the error-log service.
''' </summary>
Public Class ApplicationError
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read from configuration for each page instance. It is public so the markup's binding
    ''' expressions can use it.
    ''' </summary>
    Public strApplicationName As String = ConfigurationSettings.AppSettings("ApplicationName")
    Public strKeyID As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents chkRestart As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents hdnReportID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSend As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents pgeBody As System.Web.UI.HtmlControls.HtmlGenericControl

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '-- Behaviors
        pgeBody.Attributes("onload") = "init();"
        ' CmdCancel runs in the browser whenever the page is left, including on the postback that
        ' sends the report.
        pgeBody.Attributes("onbeforeunload") = "CmdCancel();"

        '-- Default
        If Page.IsPostBack = False Then

            '-- Grab Key
            strKeyID = Request.QueryString("ErrorID")

            '-- Assign to invisible textbox
            hdnReportID.Value = strKeyID

        Else

            '-- POSTBACK:: Retrieve hidden value
            ' 1 = Send Report
            ' 2 = Cancel
            strKeyID = hdnReportID.Value

            '-- Send report
            Dim strAction As String = hdnSend.Value
            ' hdnSend is set by client script. The IsNumeric guard keeps CInt from throwing on an
            ' empty or non-numeric value. Only 1 sends; any other value just re-renders the page.
            If IsNumeric(strAction) = True Then

                '-- Select Action
                If CInt(strAction) = 1 Then

                    '-- Send Report if numeric AND equal to 1
                    SendReport()

                    '-- Change Behaviour
                    pgeBody.Attributes("onload") = "CmdReportSent();"

                End If

            End If


        End If

        '-- Bind
        Page.DataBind()

    End Sub

    '***************************************************************************************
    '**
    '**   Function - SendReport
    '**
    '**
    '***************************************************************************************
    Function SendReport()


        '-- Program Variables
        Dim objResult As Object

        '-- Configuration Settings
        Dim objWebServiceSettings As New WebServiceSettings
        '-- Load Values here in case required in the future
        objWebServiceSettings.URL = System.Configuration.ConfigurationSettings.AppSettings("SyraBex.ErrService.wsErrorLog")
        objWebServiceSettings.Username = System.Configuration.ConfigurationSettings.AppSettings("ErrServiceUserName")
        objWebServiceSettings.Password = System.Configuration.ConfigurationSettings.AppSettings("ErrServicePassword")
        objWebServiceSettings.Domain = System.Configuration.ConfigurationSettings.AppSettings("ErrServiceDomain")
        objWebServiceSettings.Timeout = System.Configuration.ConfigurationSettings.AppSettings("ErrServiceTimeout")
        '-- Proxy
        objWebServiceSettings.ProxyURL = System.Configuration.ConfigurationSettings.AppSettings("ProxyURL")
        objWebServiceSettings.ProxyPort = System.Configuration.ConfigurationSettings.AppSettings("ProxyPort")
        objWebServiceSettings.ProxyUsername = System.Configuration.ConfigurationSettings.AppSettings("ProxyUsername")
        objWebServiceSettings.ProxyPassword = System.Configuration.ConfigurationSettings.AppSettings("ProxyPassword")
        objWebServiceSettings.ProxyDomain = System.Configuration.ConfigurationSettings.AppSettings("ProxyDomain")

        '-- Grab report object
        Dim objErrorLog As New System.Collections.Hashtable
        ' Replaces the empty Hashtable created above. The report store lives in application state
        ' under System_Errors, keyed by the ErrorID value.
        objErrorLog = CType(Application("System_Errors"), System.Collections.Hashtable)

        '-- Get report
        Dim objEvent As New EventLog
        ' The report object carries its own service and proxy settings, so they are copied from
        ' configuration each time it is sent.
        ' A report already sent, or lost with the store, leaves nothing to send.
        If IsNothing(objErrorLog) OrElse IsNothing(objErrorLog(strKeyID)) Then Return objResult
        objEvent = CType(objErrorLog(strKeyID), EventLog)
        objEvent.URL = objWebServiceSettings.URL
        objEvent.Username = objWebServiceSettings.Username
        objEvent.Password = objWebServiceSettings.Password
        objEvent.Domain = objWebServiceSettings.Domain
        objEvent.Timeout = objWebServiceSettings.Timeout
        '-- Proxy
        objEvent.ProxyURL = objWebServiceSettings.ProxyURL
        objEvent.ProxyPort = objWebServiceSettings.ProxyPort
        objEvent.ProxyUsername = objWebServiceSettings.ProxyUsername
        objEvent.ProxyPassword = objWebServiceSettings.ProxyPassword
        objEvent.ProxyDomain = objWebServiceSettings.ProxyDomain

        '-- Load report Values
        Dim DateRecorded As String = objEvent.DateRecorded
        '-- **************************
        Dim CompanyName, CopyRight, ApplicationName, ApplicationVersion, ProductName, LineBreak, ErrorPage, IPAddress, ServerURL, Message, BroswerInfo, OperatingSystem, StackTrace As String
        '-- **************************
        CompanyName = objEvent.CompanyName
        CopyRight = objEvent.CopyRight
        ApplicationName = objEvent.ApplicationName
        ApplicationVersion = objEvent.ApplicationVersion
        ProductName = objEvent.ProductName
        ' Every field below is HTML-encoded before insertion, so angle brackets in a message show
        ' as text rather than markup.
        LineBreak = "<br>"
        ErrorPage = objEvent.ErrorPage
        IPAddress = objEvent.IPAddress
        ServerURL = objEvent.ServerURL
        BroswerInfo = objEvent.BroswerInfo
        OperatingSystem = objEvent.OperatingSystem
        Message = objEvent.Message
        StackTrace = objEvent.StackTrace
        '-- **************************

        '-- Compose Report
        Dim strContent, heading3, bold1 As String
        '-- **************************
        heading3 = "<span class=""heading3"">"
        ' These class names must match the rules in the style block below. Renaming either side
        ' drops the styling from the emailed report.
        bold1 = "<span class=""bold1"">"
        '-- **************************

        '-- Combine
        strContent = heading3 & "General </span>" & _
            "<br>" & bold1 & "Date Created: </span>" & Server.HtmlEncode(DateRecorded) & _
            "<br>" & bold1 & "IP Address: </span>" & Server.HtmlEncode(IPAddress) & _
            "<br>" & bold1 & "Server: </span>" & Server.HtmlEncode(ServerURL) & _
            "<br>" & bold1 & "Broswer: </span>" & Server.HtmlEncode(BroswerInfo) & _
            "<br>" & bold1 & "OS: </span>" & Server.HtmlEncode(OperatingSystem) & _
            "<br><br>" & heading3 & "Product Info </span>" & _
            "<br>" & bold1 & "Company: </span>" & Server.HtmlEncode(CompanyName) & _
            "<br>" & bold1 & "Copyright: </span>" & Server.HtmlEncode(CopyRight) & _
            "<br>" & bold1 & "Application: </span>" & Server.HtmlEncode(ApplicationName) & _
            "<br>" & bold1 & "Product: </span>" & Server.HtmlEncode(ProductName) & _
            "<br>" & bold1 & "Version: </span>" & Server.HtmlEncode(ApplicationVersion) & _
            "<br>" & bold1 & "Error Page: </span>" & Server.HtmlEncode(ErrorPage) & _
            "<br><br>" & heading3 & "Details </span>" & _
            "<br>" & Server.HtmlEncode(Message) & LineBreak
        '-- DO Not modify the relationship to the style sheet
        strContent = "<html><head><style type=""text/css"">" & _
                        ".style1, .bold1, .heading3 {" & _
                            "font-size: 8pt;" & _
                            "line-height: 10pt;" & _
                            "color: rgb(0,0,0);" & _
                            "font-style: normal;" & _
                            "font-weight: normal;  " & _
                            "font-family: Verdana, Arial, Tahoma, sans-serif;" & _
                            "text-decoration: none;" & _
                        "}" & _
                        ".bold1 {" & _
                            "font-weight: bold" & _
                        "}" & _
                        ".heading3 {" & _
                            "font-size: 10pt;" & _
                            "line-height: 12pt;" & _
                            "font-weight: bold" & _
                        "}</style></head><body class=""style1"">" & strContent & "</body></html>"

        '-- Streaming into report
        objEvent.SendErrorReport(strContent)

        '-- Clear Report from Application collection
        Application.Lock()
        objErrorLog.Remove(strKeyID)

        '-- re-assign & unlock
        ' Removed and written back under the application lock. The entry is removed only after
        ' SendErrorReport returns, so a send that throws leaves the report in the store.
        Application("System_Errors") = objErrorLog
        Application.UnLock()

        '-- Return
        Return objResult

    End Function


End Class
