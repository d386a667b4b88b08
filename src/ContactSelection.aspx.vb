Imports System.Web.UI.WebControls

Public Class ContactSelection
    Inherits System.Web.UI.Page

    Protected WithEvents txtName As System.Web.UI.HtmlControls.HtmlInputText

    Protected WithEvents btnTo As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents dgSelectContact As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCc As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnBcc As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents selContacts As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnClear As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents chkCasual As System.Web.UI.HtmlControls.HtmlInputCheckBox
    ''' <summary>
    ''' A missing SearchSize setting converts to 0, and TOP 0 in the contact query returns no rows.
    ''' </summary>
    Public intSearchSize As Integer = CInt(Configuration.ConfigurationSettings.AppSettings("SearchSize"))
    Private intRegion As Integer = CInt(Configuration.ConfigurationSettings.AppSettings("Region"))
    Private strSQL As String
    Public strStartDate As String
    Public strEndDate As String
    ''' <summary>
    ''' Page fields start fresh on every request and are only filled from the query string on the
    ''' first load, so on a postback these filters are back at 0 or Nothing.
    ''' </summary>
    Public intRosterID As Integer = 0
    Public intWeekNum As Integer = 0
    Public intShiftID As Integer = 0
    Public intWeekDayID As Integer = 0
    Public intLocationID As Integer = 0
    Public intSelectMode As Integer = 0
    Public intTypeID As Integer = 0
    Public strUpdateField As String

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
        If IsNothing(Session("ERS_USER")) Then        'Redirect if not logged in
            ' Redirect ends the response here by default, so nothing below runs for a user who is
            ' not logged in.
            Response.Redirect("denied.aspx?ErrorID=1001")
        End If
        If Not Page.IsPostBack Then                  'Initialise the page if it's the first time displayed
            If Request.QueryString("updateField") <> "" Then 'Rosters update multiple shift/weekdays
                strUpdateField = Request.QueryString("updateField")
            End If
            ' A missing or non-numeric value leaves the default of 0. Numeric text with a fraction
            ' is rounded by CInt, so "1.6" becomes 2.
            If IsNumeric(Request.QueryString("selMode")) Then 'Single or Multi select mode (1-2)
                intSelectMode = CInt(Request.QueryString("selMode"))
            End If
            If IsNumeric(Request.QueryString("TypeID")) Then 'Status Type to show all or not or use default 
                intTypeID = CInt(Request.QueryString("TypeID"))
            End If
            If IsNumeric(Request.QueryString("RosterID")) Then 'Make sure we have a legal ID
                intRosterID = CInt(Request.QueryString("RosterID"))
            End If
            If IsNumeric(Request.QueryString("WeekNum")) Then 'Make sure we have a legal ID
                intWeekNum = CInt(Request.QueryString("WeekNum"))
            End If
            If IsNumeric(Request.QueryString("ShiftID")) Then 'Make sure we have a legal ID
                intShiftID = CInt(Request.QueryString("ShiftID"))
            End If
            If IsNumeric(Request.QueryString("DayID")) Then 'Make sure we have a legal ID
                intWeekDayID = CInt(Request.QueryString("DayID"))
            End If
            If IsNumeric(Request.QueryString("LocationID")) Then 'Make sure we have a legal ID
                intLocationID = CInt(Request.QueryString("LocationID"))
            End If
            If Request.QueryString("StartDate") <> "" Then 'Rosters prefilter contacts by roster start date
                strStartDate = Request.QueryString("StartDate")
            End If
            If Request.QueryString("EndDate") <> "" Then 'Rosters prefilter contacts by roster end date
                strEndDate = Request.QueryString("EndDate")
            End If
            selContacts.Disabled = True 'No contacts selected yet
        End If
        ' This runs on every request, including postbacks, so binding expressions see the filter
        ' fields set only when the page first loads.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Refills the list with at most intSearchSize contacts in name order. Rows with a ContactID of
    ''' 0 or below are left out.
    ''' </summary>
    Public Function Display_Contacts()
        selContacts.Items.Clear() 'Clear the drop down list box
        ' intSearchSize is an Integer, so only its digits are joined into the SQL text.
        strSQL = "SELECT TOP " & intSearchSize & " ContactID, DisplayName From Contact " _
        & " Where ContactID > 0 " _
        & " Order By DisplayName"
        Dim i As Integer, ds As DataSet
        Dim RalvibexObj As New RalvibexEmployeeData.EmployeeData
        ds = RalvibexObj.SelectSQl(strSQL)
        Dim strDisplayName As String
        For i = 0 To ds.Tables(0).Rows.Count - 1
            ' When DisplayName is null, strDisplayName keeps the text from the previous row, or Nothing
            ' on the first row.
            If Not IsDBNull(ds.Tables(0).Rows(i)("DisplayName")) Then strDisplayName = ds.Tables(0).Rows(i)("DisplayName")
            selContacts.Items.Add(New ListItem(strDisplayName, ds.Tables(0).Rows(i)("ContactID")))
        Next
        ds = Nothing
    End Function

End Class
