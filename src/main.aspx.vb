Public Class main
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private strSQL As String
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Public strApplicationName As String = System.Configuration.ConfigurationSettings.AppSettings("ApplicationName")
    Private intReportingTool As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("ReportingTool"))
    Private intEnableRules As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("EnableRules"))

    Public oUserDetails As New UserDetails
    Public oSecurityCheck As New SecurityCheck
    Public intDefaultLocationID As Integer
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim blnLogin As Boolean = False         ' Verifies the user details are currently set

        ' Check we have a valid license key
        Dim oLicense As New ApplicationLicense
        oLicense.ConnectionString = strConnect
        If Not oLicense.CheckLicenseKey("") Then
            Response.Redirect("License.aspx?error=1")
        ElseIf oLicense.LicenseMode = "D" Then ' License in Demo Mode
            If oLicense.Get_ShiftCount > oLicense.MaxUsers Then
                Response.Redirect("License.aspx?error=3")
            End If
        Else ' Register Count
            If oLicense.Get_StaffCount > oLicense.MaxUsers Then
                Response.Redirect("License.aspx?error=2")
            End If
        End If

        If Not Page.IsPostBack Then

            ' Performs a security check to ensure the user is logged on.
            If oSecurityCheck.RunCheck Then
                oUserDetails.UserID = Session("ERS_USER").UserID
                If oUserDetails.SetUserDetails Then
                    oSecurityCheck.UserID = Session("ERS_USER").UserID
                    If oSecurityCheck.IsAdministrator Then
                        ' Show that the user has admin rights
                        Literal1.Text = "<a class=""menuButton"" style=""text-decoration:none"" href=""JavaScript:void(0);""" & _
                                        " onclick=" & """return buttonClick(this, 'adminMenu');""" & _
                                        " onmouseover=" & """buttonMouseover(this, 'adminMenu');"">" & _
                                        "Administrator</a>"
                    End If
                    blnLogin = True

                End If
            End If

            ' Check the user log on status
            If Not blnLogin Then
                Response.Redirect("ntautologon.aspx")
            End If

            Me.DataBind()
        ElseIf IsNumeric(hdnLogout.Value) Then
            Call Logout()
        End If
        
        If intReportingTool = ReportingTool.SRS Then
            AdminSep.Visible = False
            hypReport.Visible = False
        End If

        If intEnableRules = 0 Then
            ' Hide
            hypRules.Visible = False
        End If

    End Sub

    Public Function Logout()
        Session.Abandon()
        Response.Redirect("logon1.aspx")
    End Function

End Class
