''' <summary>
''' The report dialog that reportsmain.aspx opens (ManageReport.aspx?ReportID=N, 0 for a new
''' report): it shows the report and saves it through ReportDetails.SetReportDetails.
''' </summary>
Public Class ManageReport
    Inherits System.Web.UI.Page

    Protected WithEvents hdnReportID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReport As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            Dim objReport As New ReportDetails
            If IsNumeric(Request.QueryString("ReportID")) Then objReport.ID = CInt(Request.QueryString("ReportID"))
            hdnReportID.Value = objReport.ID.ToString
            If objReport.GetReportDetails() Then
                txtName.Text = objReport.Name
                txtDescription.Text = objReport.Description
                txtReport.Text = objReport.Report
                chkStatus.Checked = objReport.Status
            End If
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim objReport As New ReportDetails
        objReport.ID = CInt(hdnReportID.Value)
        objReport.Name = txtName.Text
        objReport.Description = txtDescription.Text
        objReport.Report = txtReport.Text
        objReport.Status = chkStatus.Checked
        objReport.SetReportDetails()
        Response.Redirect("close.htm")
    End Sub

End Class
