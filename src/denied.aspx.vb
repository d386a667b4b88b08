Imports System.Configuration

Public Class denied
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Defaults shown when no recognised ErrorID is given. They are public so the markup can bind
    ''' them.
    ''' </summary>
    Public strTitle As String = "Permission Denied"
    Public strMessage As String = "You do not have permission to view the page you have requested."
    Protected WithEvents hlkAdminEmail As System.Web.UI.WebControls.HyperLink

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim eid As Integer
        Dim SysAdmin As Object = ConfigurationSettings.AppSettings.Item("SysAdminEmail")

        ' Title, message and link are set only on the first load.
        If Not Page.IsPostBack Then
            If IsNumeric(Request.QueryString("ErrorID")) Then
                eid = Request.QueryString("ErrorID")
                ' Only 1001 changes the text. Other numbers keep the permission-denied defaults.
                Select Case eid
                    Case 1001
                        strTitle = "Session Expiried!"
                        strMessage = "Please login again."
                End Select
            End If
            ' Both the link and its text come from the SysAdminEmail setting.
            hlkAdminEmail.NavigateUrl = "mailto:" & SysAdmin
            hlkAdminEmail.Text = SysAdmin
        End If

        Page.DataBind()
    End Sub

End Class
