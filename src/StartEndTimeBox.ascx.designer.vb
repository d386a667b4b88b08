Partial Public Class StartEndTimeBox

    '''<summary>
    '''txtHH control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHH As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtMM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMM As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''dropAP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dropAP As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblHStart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHStart As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHEnd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHEnd As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''trLabelsTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trLabelsTop As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tBoxStartTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tBoxStartTime As Global.SyraBex.TimeBoxes

    '''<summary>
    '''tBoxEndTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tBoxEndTime As Global.SyraBex.TimeBoxes

    '''<summary>
    '''StartEndValSummary control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StartEndValSummary As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''CustomValidator1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CustomValidator1 As Global.System.Web.UI.WebControls.CustomValidator
End Class
