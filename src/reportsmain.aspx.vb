Public Class reportsmain
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents txtDMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnApply As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cellIFRAME As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cellButtons As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents SysReportFrame As System.Web.UI.HtmlControls.HtmlGenericControl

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
        'Put user code to initialize the page here

        If Page.IsPostBack = False Then
            ' intDMode stays 0 when dmode is missing, not numeric or beyond an Integer, so the page
            ' falls back to the normal list with its side buttons shown.
            Dim intDMode As Integer

            btnApply.Visible = False

            If IsNumeric(Request.QueryString("dmode")) = True AndAlso Math.Abs(CDbl(Request.QueryString("dmode"))) <= Integer.MaxValue Then
                intDMode = CInt(Request.QueryString("dmode"))

                ' Only 1 switches to selection mode: side buttons hidden, the frame widened across
                ' both columns and Apply shown. Any other number looks like 0 here but is still
                ' passed on.
                If intDMode = 1 Then
                    cellButtons.Visible = False
                    cellIFRAME.ColSpan = 2
                    btnApply.Visible = True
                End If
            End If

            ' The mode goes into a hidden field and into the frame URL, so the framed list uses
            ' the same mode. For example, dmode=1 loads report_list.aspx?dmode=1.
            txtDMode.Value = intDMode.ToString
            SysReportFrame.Attributes.Add("SRC", "report_list.aspx?dmode=" & intDMode.ToString)
        End If

        Page.DataBind()
    End Sub


End Class
