Imports System.configuration

Public Class License
    Inherits System.Web.UI.Page

    Protected WithEvents hlkAdminEmail As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblSysMessage As System.Web.UI.WebControls.Label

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
        Dim strErrorMsg As String = ""
        Dim SysAdmin As Object = ConfigurationSettings.AppSettings.Item("SysAdminEmail")

        ' Only the values 1, 2 and 3 produce a message. A non-numeric or other value leaves the
        ' label empty.
        If IsNumeric(Request.QueryString("error")) Then
            '1 = NOT Valid
            Select Case CInt(Request.QueryString("error"))
                Case 1
                    strErrorMsg = "Invalid License Key."
                Case 2
                    strErrorMsg = "You have exceeded the Maximum Number of Licensed Users."
                Case 3
                    strErrorMsg = "Demo Mode: You have exceeded the Maximum Number of Shifts."
            End Select
        End If

        ' Unlike the denied page, this runs on every request, postbacks included.
        lblSysMessage.Text = strErrorMsg

        ' Link target and text both come from the SysAdminEmail setting.
        hlkAdminEmail.NavigateUrl = "mailto:" & SysAdmin
        hlkAdminEmail.Text = SysAdmin

        Page.DataBind()

    End Sub

End Class
