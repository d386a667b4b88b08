Public Class Contents
    Inherits System.Web.UI.Page

    Public intReportingTool As Integer = CInt(Configuration.ConfigurationSettings.AppSettings("ReportingTool"))
    Public strReportServer As String = Configuration.ConfigurationSettings.AppSettings("ReportServer")
    ''' <summary>
    ''' Without a session user both rights checks are skipped, so this stays 1 and every menu row
    ''' stays visible.
    ''' </summary>
    Public intAdmin As Integer = 1
    Protected WithEvents trRosterButton As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trStaffButton As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trLocationButton As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trReportButton As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trEventButton As System.Web.UI.HtmlControls.HtmlTableRow

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsNothing(Session("ERS_USER")) Then
            ' Late-bound on the session object, which must expose CanRunReports and UserType.
            If Session("ERS_USER").CanRunReports = False Then   'User does not have report rights
                trReportButton.Visible = False      'So report menu item is invisible
            End If
            ' Only UserType 1 or 2 keeps admin rights.
            If Not (Session("ERS_USER").UserType = UserType.Admin Or Session("ERS_USER").UserType = UserType.SuperUser) Then
                intAdmin = 0                        'User does not have admin rights
                trLocationButton.Visible = False    'So maintenance menu items are invisible
            End If
        End If
        ' Binding runs after the rights checks so expressions see the final intAdmin.
        Page.DataBind()
    End Sub

End Class
