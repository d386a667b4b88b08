' Shows every row of tbl_VERSRules in a grid and lets an admin edit one rule, chosen by the RuleID
' query value, through two text boxes. On the first request Page_Load loads the chosen rule into
' the boxes and binds the grid. A postback saves the boxes back to the database, for admins only,
' and then redirects to the bare page. Super users get the page with the update button disabled.
' All three data methods share the strConnect and strSQL fields.
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data

Public Class ManageRules
    Inherits System.Web.UI.Page
    Protected WithEvents hdnRuleID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnUpdate As System.Web.UI.HtmlControls.HtmlInputButton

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

    ''' <summary>
    ''' The connection string comes from the ERSDSN app setting and is read once per page instance.
    ''' </summary>
    Private strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")
    Private strSQL As String
    Protected WithEvents txtRuleName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtRuleValue As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents dgRules As System.Web.UI.WebControls.DataGrid

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing session user goes to denied.aspx with ErrorID 1001. Any user type other than
        ' SuperUser or Admin goes to denied.aspx without an ID.
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        Else
            If Session("ERS_USER").UserType = UserType.SuperUser Then
                btnUpdate.Disabled = True
            Else
                If Session("ERS_USER").UserType <> UserType.Admin Then 'For Admin
                    Response.Redirect("denied.aspx")
                End If
            End If
        End If

        If Not Page.IsPostBack Then
            ' A non-numeric or absent RuleID leaves the hidden field empty, so a later postback
            ' saves nothing.
            If IsNumeric(Request.QueryString("RuleID")) Then
                hdnRuleID.Value = CInt(Request.QueryString("RuleID"))
                ' Clearing the ID when no row matches stops SaveRuleDetails from running an update
                ' against a missing rule.
                If GetRuleDetails() = False Then hdnRuleID.Value = ""
            End If

            Display_All_Rules()
        Else
            If Session("ERS_USER").UserType = UserType.Admin Then
                SaveRuleDetails()
            End If
            ' After a postback, the redirect rebuilds the page from a fresh request without
            ' RuleID. The grid then shows the saved values and the edit boxes come back empty.
            Response.Redirect("ManageRules.aspx")
        End If

    End Sub
    ''' <summary>
    ''' Returns True only when the reader finds a row. Otherwise the function's default value of
    ''' False is returned and the text boxes are left unchanged.
    ''' </summary>
    Function GetRuleDetails() As Boolean
        strSQL = "Select * From tbl_VERSRules Where pkRuleID = @RuleID"
        Dim dtrRules As SqlClient.SqlDataReader
        dtrRules = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlClient.SqlParameter("@RuleID", hdnRuleID.Value))

        If dtrRules.Read Then
            GetRuleDetails = True
            txtRuleName.Value = dtrRules("RuleName")
            txtRuleValue.Value = dtrRules("RuleValue")
        End If
        dtrRules.Close()
        dtrRules = Nothing
    End Function
    Function SaveRuleDetails()
        ' In VB the bound 3 gives four slots, 0 through 3, one per SQL parameter.
        Dim prmArray(3) As SqlClient.SqlParameter

        Dim objDateFormat As DateFormat = New DateFormat
        objDateFormat.Region = CInt(ConfigurationSettings.AppSettings("Region"))

        ' The same numeric test used on the query string guards the update, so an empty hidden
        ' field skips the save.
        If IsNumeric(hdnRuleID.Value) Then
            prmArray(0) = New SqlClient.SqlParameter("@RuleName", SqlDbType.VarChar, 255, "RuleName")
            prmArray(0).Value = txtRuleName.Value

            prmArray(1) = New SqlClient.SqlParameter("@RuleValue", SqlDbType.VarChar, 255, "RuleValue")
            prmArray(1).Value = txtRuleValue.Value

            prmArray(2) = New SqlClient.SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            ' The timestamp is passed through DateFormat with the Region app setting before it is
            ' stored.
            prmArray(2).Value = objDateFormat.CorrectFormat(Date.Now)

            prmArray(3) = New SqlClient.SqlParameter("@RuleID", hdnRuleID.Value)
            strSQL = "Update tbl_VERSRules Set RuleName = @RuleName, " & _
                     "RuleValue = @RuleValue, " & _
                     "LastUpdated = @LastUpdated Where pkRuleID = @RuleID"
            Dim intResult As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, prmArray)
        End If
    End Function
    Function Display_All_Rules()
        strSQL = "Select * From tbl_VERSRules"
        Dim DS As DataSet
        DS = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        ' Only the first table of the result set is bound.
        dgRules.DataSource = DS.Tables(0).DefaultView
        dgRules.DataBind()
    End Function

End Class
