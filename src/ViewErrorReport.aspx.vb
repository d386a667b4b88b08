''' <summary>
''' Displays one stored error report, chosen by the ReportID query-string value. On the first
''' request Page_Load looks that ID up in a Hashtable held in application state under
''' "System_Errors" and copies the report's properties into page fields. It then builds HTML from
''' those fields, in General, Product Info and Details sections, and puts it in lblReport. DataBind
''' runs on every request, including postbacks, after the fields have been set.
''' </summary>
Public Class ViewErrorReport
    Inherits System.Web.UI.Page

#Region "Variable Declaration"

    ''' <summary>
    ''' Receives the whole report as one HTML string built in Page_Load.
    ''' </summary>
    Protected WithEvents lblReport As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Public fields like this one stay Nothing on a postback, because they are only assigned
    ''' inside the first-load branch.
    ''' </summary>
    Public strIPAddress As String
    Public strServerURL As String
    Public strBrowserInfo As String
    Public strOperatingSystem As String
    Public strErrorMessage As String
    Public strErrorSource As String
    Public strException As String
    Public strSTrace As String
    Public strDateCreated As String
    Dim strErrorPage As String
    Dim strApplicationName As String
    Dim strApplicationVersion As String
    Dim strProductName As String
    Dim strCompanyName As String
    Dim strCopyRight As String
    Public objAssemblyInfo As New ProjectInfo


#End Region


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    handles myBase.Load

        ' On a postback the label keeps its text through view state, so the lookup is not
        ' repeated.
        If Not Page.IsPostBack Then

            ' This is Nothing when the parameter is missing from the URL.
            Dim strReportID As String = Request.QueryString("ReportID")
            Dim objErrorLog As New System.Collections.Hashtable
            ' Application returns Object, so the item is converted to Hashtable here. The result
            ' is Nothing if nothing has been stored under this key yet.
            objErrorLog = Application("System_Errors")
            ' This default instance supplies the field values whenever the lookup below finds no
            ' stored report.
            Dim ObjReport As New EventLog

            ' Without a report ID, or for one no longer stored, the report stays empty.
            If Not IsNothing(objErrorLog) AndAlso Not IsNothing(strReportID) AndAlso objErrorLog.ContainsKey(strReportID) Then ObjReport = objErrorLog.Item(strReportID)
            ' Each value passes through an HtmlEncode call below before it is shown.
            strDateCreated = ObjReport.DateRecorded
            strCompanyName = ObjReport.CompanyName
            strCopyRight = ObjReport.CopyRight
            strApplicationName = ObjReport.ApplicationName
            strApplicationVersion = ObjReport.ApplicationVersion
            strProductName = ObjReport.ProductName
            strErrorPage = ObjReport.ErrorPage
            strIPAddress = ObjReport.IPAddress
            strServerURL = ObjReport.ServerURL
            strBrowserInfo = ObjReport.BroswerInfo
            strOperatingSystem = ObjReport.OperatingSystem
            strErrorMessage = ObjReport.Message
            strSTrace = ObjReport.StackTrace
            ' Every stored value is HTML-encoded, so text such as "<b>" in a message appears
            ' literally rather than as markup. Chr(34) is a double quote, giving the same
            ' class="bold1" form as the doubled quotes in the first span.
            lblReport.Text = "<span class=""heading3"">General </span><br><span class=""bold1"">Date Created: </span>" & Server.HtmlEncode(strDateCreated) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">IP Address: </span>" & Server.HtmlEncode(strIPAddress) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Server: </span>" & Server.HtmlEncode(strServerURL) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Broswer: </span>" & Server.HtmlEncode(strBrowserInfo) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">OS: </span>" & Server.HtmlEncode(strOperatingSystem) & _
                "<br><br><span class=" & Chr(34) & "heading3" & Chr(34) & ">Product Info </span><br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Company: </span>" & Server.HtmlEncode(strCompanyName) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Copyright: </span>" & Server.HtmlEncode(strCopyRight) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Application: </span>" & Server.HtmlEncode(strApplicationName) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Product: </span>" & Server.HtmlEncode(strProductName) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Version: </span>" & Server.HtmlEncode(strApplicationVersion) & _
                "<br><span class=" & Chr(34) & "bold1" & Chr(34) & ">Error Page: </span>" & Server.HtmlEncode(strErrorPage) & _
                "<br><br><span class=" & Chr(34) & "heading3" & Chr(34) & ">Details </span><br>" & Server.HtmlEncode(strErrorMessage) & "<br>"
        End If

        ' Evaluates any data-binding expressions in the page markup, which can read the public
        ' fields set above.
        DataBind()

    End Sub
End Class
