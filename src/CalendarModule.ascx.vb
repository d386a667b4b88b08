Imports System
Imports System.Text
Imports System.Configuration
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Renders an events calendar user control that shows either a month grid with up to three event
''' links per day, or a paged, sortable event list with keyword and category search. Hidden fields
''' for year, month, selected day, sort and page count carry state between postbacks, and Page_Load
''' reads them together with the posted hdnMonthDir and hdnCSort values to decide whether to redraw
''' the month, step a month, or page the list. CreateCalendar works out cell sizes and then appends
''' the header, the weekday row and the day rows to tblCalendar in that order, querying the database
''' once per day cell through ContainEvent. Category checkboxes are rebuilt from the database during
''' Init so that their posted states reach Get_Categories. Its ID list feeds Get_Keywords, and the
''' result becomes the WHERE text that Show_Events_By_Page passes to a stored procedure.
''' </summary>
Public MustInherit Class CalendarModule
    Inherits System.Web.UI.UserControl

    'Objects Created
    Public oDateFormat As New DateFormat
    ''' <summary>
    ''' Client ID of tblCalendar. It is filled at the end of Page_Load, just before Page.DataBind,
    ''' so binding expressions evaluated by that call see the rendered ID.
    ''' </summary>
    Public strCalendarID As String
    ''' <summary>
    ''' Client ID of hdnCSort, set alongside strCalendarID. When client script posts a value of 1 in
    ''' that field, the next postback pages the event list instead of drawing the month.
    ''' </summary>
    Public strCSortID As String

    'Server Controls Declaration
    Protected WithEvents tblTemp As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents hdnCal As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents trHeader As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents hldMonthYear As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' Day of the month to highlight. Empty means no selected day, and both month-stepping methods
    ''' clear it so a selection does not carry into another month.
    ''' </summary>
    Protected WithEvents hdnDay As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Inner grid that receives the weekday row and the day rows. CreateCalendar only appends rows,
    ''' so a second draw in the same request must clear it first.
    ''' </summary>
    Protected WithEvents tblCalendar As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tdCalendar As System.Web.UI.HtmlControls.HtmlTableCell
    ''' <summary>
    ''' Outer calendar table. It is hidden while the event list is shown, and its rows are replaced
    ''' with a single message cell when a search finds nothing or no category is selected.
    ''' </summary>
    Protected WithEvents tblMainCalendar As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPrev As System.Web.UI.WebControls.Label
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents txtKeyWords As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents plcCategories As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btnSelectAll As System.Web.UI.WebControls.Button
    Protected WithEvents btnClearAll As System.Web.UI.WebControls.Button
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents btnPrev As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Year shown by the calendar, kept across postbacks and changed by Month_Next and
    ''' Month_Previous when they wrap past December or January.
    ''' </summary>
    Protected WithEvents hdnYear As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnNext As System.Web.UI.WebControls.Button
    Protected WithEvents dgEventCalendar As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tblSearch As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lstUsing As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Current list page held as text. DoPaging clamps it to at least 1 and to the page count
    ''' before querying.
    ''' </summary>
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
	''' <summary>
	''' Page count from the last query, computed as Ceiling(total records / RecordsPerPage). The
	''' Previous and Next handlers clamp the page number against it.
	''' </summary>
	Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Signed sort column from the last query. Its absolute value picks the column and a negative
    ''' value means descending.
    ''' </summary>
    Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hypNewEvent As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' Hosts a hidden field created in Page_Load whose posted name contains "hdnCSortVal". The sort
    ''' code finds that field by scanning form keys for this text rather than by its full name.
    ''' </summary>
    Protected WithEvents hldCSortVal As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' On postback, a numeric value of 1 switches Page_Load into list paging. The field is cleared
    ''' afterwards, so the following postback falls back to the calendar.
    ''' </summary>
    Protected WithEvents hdnCSort As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Month 1 to 12 shown by the calendar. The value 13 is treated as a request for the current
    ''' month.
    ''' </summary>
    Protected WithEvents hdnMonth As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents trEventsSearch As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trHyperLink As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trTitle As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trEventListing As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents lblNewLine As System.Web.UI.WebControls.Label

    'Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'Local Variables
    Private _blnShowTitle As Boolean = False
    ''' <summary>
    ''' Set through NewLine. When it is false the line-break label is hidden instead of emitting a
    ''' break.
    ''' </summary>
    Private _blnNewLine As Boolean = False
    ''' <summary>
    ''' When true, CreateCalendar gives the calendar a 1-pixel border.
    ''' </summary>
    Private _blnShowGrid As Boolean = True
    ''' <summary>
    ''' On first load, chooses between the month view and the paged event list.
    ''' </summary>
    Private _blnShowCalendar As Boolean = True
    Private _blnShowSearch As Boolean = True
    Private _blnCanRecordEvents As Boolean = False
    ''' <summary>
    ''' A non-zero value restricts the list to publishing items related to this site. Zero falls
    ''' back to the signed-in user's default sites.
    ''' </summary>
    Private _intSiteID As Integer
    ''' <summary>
    ''' A non-zero value adds a CategoryID filter to the list query.
    ''' </summary>
    Private _intCategoryID As Integer
    ''' <summary>
    ''' Cell width in pixels, used only when TableWidth is empty. The calendar is then seven of
    ''' these cells wide.
    ''' </summary>
    Private _intCellSize As Integer = 50
    ''' <summary>
    ''' Sent as the stored procedure's page size and used as the divisor for the page count.
    ''' </summary>
    Private _intRecordsPerPage As Integer = 10
    Private _blnMonthName As Boolean = False
    Private _blnDayName As Boolean = False
    Private _strTableWidth As String = "100%"
    ''' <summary>
    ''' Left unset, it is Nothing, which VB compares equal to "". CreateCalendar then sets no table
    ''' height and no cell height.
    ''' </summary>
    Private _strTableHeight As String
    Private _strTitleStyle As String = "heading3"
    Private _strHeadingStyle As String = "heading3"
    Private _strHeaderRowStyle As String = "heading3"
    Private _strDaysStyle As String = "style1"
    Private _strLinkStyle As String = "bold1"
    Private _strLinkColour As String = "#000000"
    Private _strHeaderColour As String = "#FFFFFF"
    Private _strHeaderBColour As String = "#CCCCCC"
    Private _strWeekdayColour As String = "#FFFFFF"
    Private _strWeekdayBColour As String = "#DDDDDD"
    Private _strDayColour As String = "#000000"
    Private _strDayBColour As String = "#FFFFFF"
    Private _strSelectedBColour As String = "#0571A4"
    Private _strSelectedDColour As String = "#FFFFFF"
    Private _strTitle As String = "Events Calendar"
    Private blnAlreadyCreated As Boolean = False
    ''' <summary>
    ''' Total matching rows, returned through the stored procedure's output parameter.
    ''' Show_Events_By_Page sets it and DoPaging reads it afterwards to fill the page labels.
    ''' </summary>
    Private intTotalRecords As Integer
    ''' <summary>
    ''' Read from application settings when the control is created. Check_Events passes it to the
    ''' date formatter.
    ''' </summary>
    Private intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' Connection string from application settings, used by every database call in this class.
    ''' </summary>
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' strSQL is shared by ContainEvent and Get_UserDefaultSites. The cell width and height strings
    ''' are produced by CreateCalendar and read by AddDaysHeader and AddAllDays, so they must be
    ''' computed before those methods run.
    ''' </summary>
    Private strSQL, strNewCellWidth, strNewCellHeight As String

    'Properties
    Public Property Title() As String 'Title of the Calendar (Style will be used from property
        Get
            Return _strTitle
        End Get
        Set(ByVal Value As String)
            ' An empty value is ignored and the current title is kept.
            If Value <> "" Then
                _strTitle = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only when true is lblTitle shown, using TitleStyle; otherwise the label is hidden.
    ''' </summary>
    Public Property ShowTitle() As Boolean 'Determines whether the ModuleTitle or the Title of the Calendar will be displayed
        Get
            Return _blnShowTitle
        End Get
        Set(ByVal Value As Boolean)
            _blnShowTitle = Value
        End Set
    End Property

	Public Property NewLine() As Boolean 'Determines whether a line break is shown above the Calendar
		Get
			Return _blnNewLine
		End Get
		Set(ByVal Value As Boolean)
			_blnNewLine = Value
		End Set
	End Property

	Public Property ShowGrid() As Boolean 'Determines whether the Calendar will be displayed with grid or not
		Get
			Return _blnShowGrid
		End Get
		Set(ByVal Value As Boolean)
			_blnShowGrid = Value
		End Set
	End Property

    ''' <summary>
    ''' Declared as String but backed by a Boolean. The getter returns "True" or "False", and the
    ''' setter converts with CBool, so it must receive text that CBool accepts.
    ''' </summary>
    Public Property ShowCalendar() As String 'Determines whether the calender or data grid will be returned
        Get
            Return _blnShowCalendar
        End Get
        Set(ByVal Value As String)
            _blnShowCalendar = CBool(Value)
        End Set
    End Property

    Public Property ShowSearch() As String 'Determines whether the Serch section will be displayed
        Get
            Return _blnShowSearch
        End Get
        Set(ByVal Value As String)
            ' An empty value keeps the current setting, unlike ShowCalendar, which converts
            ' without this check.
            If Value <> "" Then
                _blnShowSearch = CBool(Value)
            End If
        End Set
    End Property

    Public Property CanRecordEvents() As Boolean 'Determines if the users can create new events
        Get
            Return _blnCanRecordEvents
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRecordEvents = Value
        End Set
    End Property

    Public Property SiteID() As Integer 'Whether or not to include subsite events
        Get
            Return _intSiteID
        End Get
        Set(ByVal Value As Integer)
            _intSiteID = Value
        End Set
    End Property

    Public Property CategoryID() As Integer 'Return only events with selected category
        Get
            Return _intCategoryID
        End Get
        Set(ByVal Value As Integer)
            _intCategoryID = Value
        End Set
    End Property

    ''' <summary>
    ''' Only takes effect when TableWidth is empty.
    ''' </summary>
    Public Property CellSize() As Integer 'Height and Width of the Cell
        Get
            Return _intCellSize
        End Get
        Set(ByVal Value As Integer)
            _intCellSize = Value
        End Set
    End Property

    Public Property RecordsPerPage() As Integer 'Number of Records Per Page
        Get
            Return _intRecordsPerPage
        End Get
        Set(ByVal Value As Integer)
            _intRecordsPerPage = Value
        End Set
    End Property

    ''' <summary>
    ''' A value containing "%" is split into seven percentage columns. Any other value is divided by
    ''' seven as pixels, so it must be numeric text.
    ''' </summary>
    Public Property TableWidth() As String 'Width of the Table
        Get
            Return _strTableWidth
        End Get
        Set(ByVal Value As String)
            _strTableWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Split into five rows the same way TableWidth is split into columns: a percentage is divided
    ''' by five, and any other value is divided by five as pixels.
    ''' </summary>
    Public Property TableHeight() As String 'Height of the Table
        Get
            Return _strTableHeight
        End Get
        Set(ByVal Value As String)
            _strTableHeight = Value
        End Set
    End Property

    Public Property FullMonthName() As Boolean 'Display the whole Month Name or only 3 characters
        Get
            Return _blnMonthName
        End Get
        Set(ByVal Value As Boolean)
            _blnMonthName = Value
        End Set
    End Property

    Public Property FullDayName() As Boolean 'Display the whole Weekday Name or only 3 characters
        Get
            Return _blnDayName
        End Get
        Set(ByVal Value As Boolean)
            _blnDayName = Value
        End Set
    End Property

    Public Property TitleStyle() As String 'css style to be set for the Module Title
        Get
            Return _strTitleStyle
        End Get
        Set(ByVal Value As String)
            _strTitleStyle = Value
        End Set
    End Property

    Public Property HeadingStyle() As String 'css style to be set line Months and Year
        Get
            Return _strHeadingStyle
        End Get
        Set(ByVal Value As String)
            _strHeadingStyle = Value
        End Set
    End Property

    Public Property HeaderRowStyle() As String 'css style to be set for Header Rows
        Get
            Return _strHeaderRowStyle
        End Get
        Set(ByVal Value As String)
            _strHeaderRowStyle = Value
        End Set
    End Property

    Public Property DaysStyle() As String 'css style to be set for the Days Process
        Get
            Return _strDaysStyle
        End Get
        Set(ByVal Value As String)
            _strDaysStyle = Value
        End Set
    End Property

    Public Property LinkStyle() As String 'css style to be set for the Search Hyperlinks
        Get
            Return _strLinkStyle
        End Get
        Set(ByVal Value As String)
            _strLinkStyle = Value
        End Set
    End Property

    Public Property LinkColour() As String 'Font Colour for Hyperlinks
        Get
            Return _strLinkColour
        End Get
        Set(ByVal Value As String)
            _strLinkColour = Value
        End Set
    End Property

    Public Property HeaderColour() As String 'Font colour to be assigned to the Calendar Header
        Get
            Return _strHeaderColour
        End Get
        Set(ByVal Value As String)
            _strHeaderColour = Value
        End Set
    End Property

    Public Property HeaderBColour() As String 'Background Colour to be assigned to the Calendar Header
        Get
            Return _strHeaderBColour
        End Get
        Set(ByVal Value As String)
            _strHeaderBColour = Value
        End Set
    End Property

    Public Property WeekDaysColour() As String 'Font colour to be assigned for the WeekDay Row
        Get
            Return _strWeekdayColour
        End Get
            Set(ByVal Value As String)
            _strWeekdayColour = Value
        End Set
    End Property

    Public Property WeekDaysBColour() As String 'Background colour to be assigned to the WeekDay Row
        Get
            Return _strWeekdayBColour
        End Get
        Set(ByVal Value As String)
            _strWeekdayBColour = Value
        End Set
    End Property

    Public Property DaysColour() As String 'Font colour to be assigned for the Days
        Get
            Return _strDayColour
        End Get
        Set(ByVal Value As String)
            _strDayColour = Value
        End Set
    End Property

    Public Property DaysBColour() As String 'Background Colour to be assigned for the Days
        Get
            Return _strDayBColour
        End Get
        Set(ByVal Value As String)
            _strDayBColour = Value
        End Set
    End Property

    Public Property SelectedCellColour() As String 'Background Colour for Currently Selected Day
        Get
            Return _strSelectedBColour
        End Get
        Set(ByVal Value As String)
            ' An empty value keeps the default highlight colour.
            If Value <> "" Then
                _strSelectedBColour = Value
            End If
        End Set
    End Property

    Public Property SelectedFontColour() As String 'Font Colour for Currently Selected Day
        Get
            Return _strSelectedDColour
        End Get
        Set(ByVal Value As String)
            If Value <> "" Then
                _strSelectedDColour = Value
            End If
        End Set
    End Property

	''' <summary>
	''' Category checkboxes are created here, during Init, so they exist before ASP.NET applies
	''' posted form values. Get_Categories and the select and clear handlers can then read and
	''' change their Checked state.
	''' </summary>
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This call is required by the ASP.NET Web Form Designer.
		InitializeComponent()

        'Now call all Set Array Methods
        Set_Categories()
    End Sub

	''' <summary>
	''' Applies the display options to the fixed controls on every request, then decides what to
	''' draw. Calendar state is carried in hidden fields rather than kept on the server between
	''' requests.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set Width and Height of the Table
		tblTemp.Width = _strTableWidth
        tblTemp.Height = _strTableHeight

        If _blnNewLine = True Then
            lblNewLine.Text = "<br>"
        Else
            lblNewLine.Visible = False
        End If

        If _blnShowTitle = True Then 'Only display the Title if Module Title is set to be true
            lblTitle.CssClass = _strTitleStyle
            lblTitle.Text = _strTitle
        Else
            lblTitle.Visible = False
        End If

        If _blnShowSearch = False Then
            trEventsSearch.Visible = False
            tblSearch.Visible = False
        End If

        dgEventCalendar.Attributes("style") = "border-collapse:collapse;BORDER-LEFT:1px solid #999999; BORDER-BOTTOM:1px solid #999999; BORDER-RIGHT:1px solid #999999"
        ' The new-event link calls CmdRecordEvent in client script. Without permission, its whole
        ' row is hidden.
        If _blnCanRecordEvents = True Then
            hypNewEvent.Visible = True
            hypNewEvent.CssClass = _strLinkStyle
            hypNewEvent.Attributes("style") = "color:" & _strLinkColour
            hypNewEvent.NavigateUrl = "javascript:CmdRecordEvent();"
        Else
            trHyperLink.Visible = False
            hypNewEvent.Visible = False
        End If

        ' Recreated on every request so its posted value can be found again. DoPaging and
        ' Show_Events_By_Page look it up by scanning Request.Form for a key containing
        ' "hdnCSortVal".
        Dim hdnCSortVal As New HtmlInputHidden
        hdnCSortVal.ID = "hdnCSortVal"
        hldCSortVal.Controls.add(hdnCSortVal)

        ' First request: start at today's year and month with no selected day, then draw either
        ' the month or the first page of the event list.
        If Not Page.IsPostBack Then 'This is for Refreshing the Calendar
            hdnYear.Value = Year(Now)
            hdnMonth.Value = Month(Now)
            hdnDay.Value = ""

            ' In calendar mode the pager, the list row and the grid are hidden before the month is
            ' drawn.
            If _blnShowCalendar = True Then
                tblPager.Visible = False
                trEventListing.Visible = False
                dgEventCalendar.Visible = False
                CreateCalendar() 'Set Month/Year Heading
            Else
                Get_Categories()
                ' List mode starts at page 1. DoPaging validates the number and runs the query.
                txtPageNum.Value = 1
                tblPager.Visible = True
                dgEventCalendar.Visible = True
                tblMainCalendar.Visible = False
                DoPaging()
            End If
        Else 'This is a Postback, check to see what calendar function needs to be executed
            ' Postback dispatch is checked in this order: hdnCSort equal to 1 pages the list, then
            ' a posted hdnMonthDir of -1 or 1 steps the month, and anything else redraws the
            ' current month when the calendar view is on. Button click handlers run after
            ' Page_Load, so they may redraw again.
            If IsNumeric(hdnCSort.Value) Then
                If CDbl(hdnCSort.Value) = 1 Then
                    tblMainCalendar.Visible = False
                    DoPaging()
                    hdnCSort.Value = ""
                End If
            ElseIf IsNumeric(Request.Form("hdnMonthDir")) Then
                If CDbl(Request.Form("hdnMonthDir")) = -1 Then 'Move 1 Month Back
                    Month_Previous()
                ElseIf CDbl(Request.Form("hdnMonthDir")) = 1 Then 'Move 1 Month Forward
                    Month_Next()
                End If
            Else
                If _blnShowCalendar = True Then
                    tblPager.Visible = False
                    trEventListing.Visible = False
                    dgEventCalendar.Visible = False
                    CreateCalendar()
                End If
            End If
        End If

        strCalendarID = tblCalendar.ClientID
        strCSortID = hdnCSort.ClientID
        ' Evaluates binding expressions for the whole page after the client IDs above have been
        ' set.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Returns up to three events whose date range covers the given day, as a flat comma list of ID
    ''' and title pairs. Events 5 and 8 give "5,TitleA,8,TitleB", which AddAllDays splits and reads
    ''' two entries at a time. An empty string means the day has no events.
    ''' </summary>
    Function ContainEvent(ByVal thisYear, ByVal thisMonth, ByVal thisDay) As String
        Dim intCounter As Integer
        Dim dtsEventCalendar As DataSet
        Dim oDateFormat As New DateFormat
        Dim strEvents As String = ""
        Dim datCurrent As String
        oDateFormat.Region = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
        ' Built as year/month/day without zero padding; month 9, day 3 gives the year followed by
        ' "/9/3".
        datCurrent = thisYear & "/" & thisMonth & "/" & thisDay

        ' DateDiff(d, start, day) >= 0 means the event starts on or before the day, and
        ' DateDiff(d, end, day) <= 0 means it ends on or after it. A multi-day event therefore
        ' appears in every cell it spans.
        strSQL = "Select Distinct Top 3 tbl_EventCalendar.EventID, EventTitle From tbl_EventCalendar " & _
                    "Inner Join tbl_EventPublish On tbl_EventPublish.EventID = tbl_EventCalendar.EventID " & _
                    "Where (DateDiff(d,EventStartDate,'" & datCurrent & "') >= 0 And " & _
                    "DateDiff(d,EventEndDate,'" & datCurrent & "') <= 0) And (tbl_EventCalendar.EventPublish = 1) "
        If Not IsNothing(Session("UserID")) Then
            If IsNumeric(Session("UserID")) Then
                ' strSQL is read as the left operand before Get_UserDefaultSites runs, and that
                ' function reassigns the same field for its own query. The event query survives
                ' only because VB evaluates operands left to right, so the order must not be
                ' swapped.
                strSQL = strSQL & Get_UserDefaultSites()
            End If
        End If
        dtsEventCalendar = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        'Titles are returned as HTML, their commas written as &#44; so that they do not split the list
        For intCounter = 0 To dtsEventCalendar.Tables(0).Rows.Count - 1
            If strEvents = "" Then
                strEvents = dtsEventCalendar.Tables(0).Rows(intCounter).Item("EventID") & "," & Replace(Server.HtmlEncode("" & dtsEventCalendar.Tables(0).Rows(intCounter).Item("EventTitle")), ",", "&#44;")
            Else
                strEvents = strEvents & "," & dtsEventCalendar.Tables(0).Rows(intCounter).Item("EventID") & "," & Replace(Server.HtmlEncode("" & dtsEventCalendar.Tables(0).Rows(intCounter).Item("EventTitle")), ",", "&#44;")
            End If
        Next
        Return strEvents
    End Function

	''' <summary>
	''' Sizes the calendar from TableWidth and TableHeight (or CellSize), applies the grid border,
	''' then builds the header, the weekday row and the day rows.
	''' </summary>
	Sub CreateCalendar()
        tblMainCalendar.Visible = True
        tblCalendar.Visible = True

		If _strTableWidth <> "" Then 'if width of the table is set
			If InStr(_strTableWidth, "%") > 0 Then 'if percentage is used, i.e. 100%
				' For "100%", 100 / 7 is 14.29, CInt gives 14, and each column becomes "14%".
				strNewCellWidth = CInt(Replace(_strTableWidth, "%", "") / 7) & "%" 'then divide the per cent by 7
			Else
				' For "700", each column is 100 pixels wide.
				strNewCellWidth = CInt(_strTableWidth / 7) 'else we assume that width is in pixels and we divide it by 7
			End If

			tblMainCalendar.Width = _strTableWidth
		Else
			' With the default CellSize of 50, the whole calendar is 350 pixels wide.
			strNewCellWidth = _intCellSize
			tblMainCalendar.Width = _intCellSize * 7 & "" 'to set the width of the whole calendar table
		End If

		If _strTableHeight <> "" Then 'if height of the table is set
			If InStr(_strTableHeight, "%") > 0 Then 'if percentage is used, i.e. 100%
				' For "100%", each row becomes "20%"; for "500", each row is 100 pixels high.
				strNewCellHeight = CInt(Replace(_strTableHeight, "%", "") / 5) & "%" 'then divide the per cent by 5
			Else
				strNewCellHeight = CInt(_strTableHeight / 5) 'else we assume that height is in pixels and we divide it by 5
			End If

			tblMainCalendar.Height = _strTableHeight
		End If

        ' With a header row style, the border is drawn collapsed on the inner table; without one,
        ' it goes on the outer table. Both cases give the inner table a 1-pixel border.
        If _blnShowGrid = True Then
            If _strHeaderRowStyle = "" Then
                tblMainCalendar.Attributes("style") = "border-style: solid; border-width: 1px; border-color:" & _strWeekdayBColour
                tblCalendar.Border = "1"
            Else
                tblCalendar.Attributes("style") = "border-collapse: collapse; border-style: solid; border-width: 1px; border-color:" & _strWeekdayBColour
                tblCalendar.Border = "1"
            End If
        End If

        tblCalendar.BgColor = _strWeekdayBColour

        ' Order matters here. Each call appends rows to tblCalendar, so the weekday row must be
        ' added before the day rows.
        AddCalendarHeader()
		AddDaysHeader()
		AddAllDays()
	End Sub

	''' <summary>
	''' Fills the three fixed header cells: the previous-month arrow, the month and year label, and
	''' the next-month arrow.
	''' </summary>
	Sub AddCalendarHeader()
		Dim thislabel As New Label

        thislabel.Attributes("style") = "color:" & _strHeaderColour
        thislabel.CssClass = _strHeadingStyle

        ' Month 13 shows the current month and writes today's month and year back into the hidden
        ' fields, so AddAllDays, which runs next, sees a real month.
        If CInt(hdnMonth.Value) <> 13 Then
            ' FullMonthName chooses the full month name; otherwise MonthName returns its
            ' abbreviated form.
            If _blnMonthName = True Then
                thislabel.Text = MonthName(CInt(hdnMonth.Value), False) & " " & hdnYear.Value
            Else
                thislabel.Text = MonthName(CInt(hdnMonth.Value), True) & " " & hdnYear.Value
            End If
        Else
            If _blnMonthName = True Then
                thislabel.Text = MonthName(Month(Now), False) & " " & Year(Now)
            Else
                thislabel.Text = MonthName(Month(Now), True) & " " & Year(Now)
            End If
            hdnMonth.Value = Month(Now)
            hdnYear.Value = Year(Now)
        End If

        ' With a header row style the cells take that CSS class and no border. Otherwise they get
        ' an outset border in the header background colour, and the row takes that background.
        If _strHeaderRowStyle <> "" Then
            trHeader.Cells(0).Attributes("class") = _strHeaderRowStyle
            trHeader.Cells(1).Attributes("class") = _strHeaderRowStyle
            trHeader.Cells(2).Attributes("class") = _strHeaderRowStyle
            trHeader.Cells(0).Attributes("style") = "border-style: none"
            trHeader.Cells(1).Attributes("style") = "border-style: none"
            trHeader.Cells(2).Attributes("style") = "border-style: none"
        Else
            trHeader.Cells(0).Attributes("style") = "border-style: outset; border-width: 1px; border-color:" & _strHeaderBColour
            trHeader.Cells(1).Attributes("style") = "border-style: outset; border-width: 1px; border-color:" & _strHeaderBColour
            trHeader.Cells(2).Attributes("style") = "border-style: outset; border-width: 1px; border-color:" & _strHeaderBColour
            trHeader.BgColor = _strHeaderBColour
        End If

        'For Previous Month
        trHeader.Cells(0).Attributes("onmouseover") = "this.style.cursor='hand';"
        lblPrev.Attributes("style") = "color:" & _strHeaderColour
        lblPrev.CssClass = _strHeadingStyle
        lblPrev.Text = "<<"

		'For Month/Year
        hldMonthYear.Controls.Clear()
        ' The placeholder is cleared just before this, so repeated calls in one request leave a
        ' single label.
        hldMonthYear.Controls.Add(thislabel)

        'For Next Month
        trHeader.Cells(2).Attributes("onmouseover") = "this.style.cursor='hand';"
        lblNext.Attributes("style") = "color:" & _strHeaderColour
        lblNext.CssClass = _strHeadingStyle
        lblNext.Text = ">>"
    End Sub

	''' <summary>
	''' Adds one row of seven weekday headings. Each heading is wrapped in a nested full-size table
	''' so the label sits left-aligned and vertically centred.
	''' </summary>
	Sub AddDaysHeader()
		Dim intCounter As Integer
		Dim thislabel As Label
		Dim thisTable As HtmlTable

        ' Replaces the whole style attribute of tblCalendar with only the header border colour,
        ' overriding any style CreateCalendar assigned.
        tblCalendar.Attributes("style") = "border-color:" & _strHeaderBColour
        tblCalendar.Rows.Add(New HtmlTableRow)

        'To Add the Days' Column
		For intCounter = 0 To 6
			thislabel = New Label
            thislabel.CssClass = _strHeadingStyle
            thislabel.Attributes("style") = "color:" & _strWeekdayColour
			thisTable = New HtmlTable
            thisTable.Width = "100%"
            thisTable.Height = "100%"
            thisTable.CellPadding = "3"
            thisTable.CellSpacing = "0"

            thisTable.Rows.Add(New HtmlTableRow)
            thisTable.Rows(thisTable.Rows.Count - 1).Cells.Add(New HtmlTableCell)

            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Align = "left"
            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).VAlign = "middle"
            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).NoWrap = False
            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Width = "100%"
            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Height = "100%"

            If _blnDayName = True Then
                ' With FirstDayOfWeek.Monday, index 1 is Monday and 7 is Sunday. The columns
                ' therefore run Monday to Sunday, matching the blank-cell count in AddAllDays.
                thislabel.Text = WeekdayName(intCounter + 1, False, FirstDayOfWeek.Monday)
            Else
                thislabel.Text = WeekdayName(intCounter + 1, True, FirstDayOfWeek.Monday)
            End If

            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Controls.Add(thislabel)

            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells.Add(New HtmlTableCell)
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).Align = "left"
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).VAlign = "middle"
            ' Uses the column width computed by CreateCalendar, which must already have run.
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).Width = strNewCellWidth
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).NoWrap = False
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).Height = "30"
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).BgColor = _strWeekdayBColour
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intCounter).Controls.Add(thisTable)
        Next
    End Sub

    ''' <summary>
    ''' Draws the day rows. Each outer pass adds one week row of exactly seven cells: leading cells
    ''' are blank until the month's first weekday, then days are numbered, and cells after the last
    ''' day are padded blank.
    ''' </summary>
    Sub AddAllDays()
        Dim intCurrentMonth, intCounter, intDays As Integer
        Dim intFirstDay, intToday, intBlankCells, intLastDay, intCYear, intCMonth As Integer
        Dim intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
        Dim thisday As Label
        Dim anchorDate As HtmlAnchor
        Dim thisTable As HtmlTable
        Dim daCurrent, dStart, strEventDate, strLink As String
        Dim oDateFormat As New DateFormat
        Dim hypLinkEvents As HyperLink
        Dim strSplit() As String
        Dim intIndex As Integer

        oDateFormat.Region = intRegion

        ' hdnYear and hdnMonth must hold numbers here, or CInt fails.
        intCYear = CInt(hdnYear.Value)
        intCMonth = CInt(hdnMonth.Value)
        intFirstDay = 1

        ' Month 13 is drawn as the current month but written back as 13.
        If intCMonth = 13 Then
            intCMonth = Month(Now)
            intCurrentMonth = 13
            hdnMonth.Value = intCurrentMonth
        Else
            intCurrentMonth = intCMonth
        End If

        ' The first of the month, reformatted as year/month/day, is used only to find the month's
        ' length.
        dStart = intCYear & "/" & intCMonth & "/" & intFirstDay
        dStart = Format(CDate(dStart), "yyyy/MM/dd")
        ' Today's day is set only when the shown month is the current one. Otherwise intToday
        ' stays 0 and no cell gets the today highlight.
        If intCYear = Year(Now) And intCMonth = Month(Now) Then
            intToday = Day(Now)
        End If
        daCurrent = DateSerial(intCYear, intCMonth, 1)
        ' Weekday with a Monday start returns 1 for Monday up to 7 for Sunday, and the loop writes
        ' one fewer blank cell than that. A month starting on Wednesday gives 3, so Monday and
        ' Tuesday are blank and day 1 lands in the third column.
        intBlankCells = Weekday(daCurrent, FirstDayOfWeek.Monday) 'First Day Of Month
        intLastDay = GetLastDay(dStart)
        intCounter = 1 'day Counter
        ' Rows keep being added while days remain. A 30-day month starting on Sunday needs 6
        ' blanks plus 30 days, which is 36 cells, so it spills into six rows.
        While intCounter <= intLastDay
            tblCalendar.Rows.Add(New HtmlTableRow)
            intDays = 0 'Cell Counter
            Do
                anchorDate = New HtmlAnchor
                anchorDate.Attributes("class") = _strDaysStyle
                anchorDate.Attributes("style") = "color:" & _strDayColour
                anchorDate.InnerText = intCounter

                thisTable = New HtmlTable
                thisTable.Width = "100%"
                thisTable.Height = "100%"
                thisTable.Border = "0"
                thisTable.CellPadding = "3"
                thisTable.CellSpacing = "0"

                thisTable.Rows.Add(New HtmlTableRow)
                thisTable.Rows(thisTable.Rows.Count - 1).Cells.Add(New HtmlTableCell)

                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Align = "right"
                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).VAlign = "top"
                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).NoWrap = False
                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Width = "100%"
                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Height = "100%"
                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Attributes("style") = "width:100%;height:100%"

                ' Blank lead-in cells do not advance the day counter.
                If intBlankCells > 1 Then
                    thisday = New Label
                    thisday.CssClass = _strDaysStyle
                    thisday.Text = "&nbsp;"
                    thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Controls.Add(thisday)
                    intBlankCells = intBlankCells - 1
                Else
                    ' Padding after the last day. The counter still increments below, so the row
                    ' keeps filling until it has seven cells.
                    If intCounter > intLastDay Then
                        thisday = New Label
                        thisday.CssClass = _strDaysStyle
                        thisday.Text = "&nbsp;"
                        thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Controls.Add(thisday)
                    Else
                        ' The today highlight and the hdnDay selection use the same colours, so a
                        ' day can carry either mark without conflict.
                        If intCounter = intToday Then
                            anchorDate.Attributes("style") = "text-decoration:none; font-weight: bold; color:" & _strSelectedDColour
                            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).BgColor = _strSelectedBColour
                        Else
                            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).BgColor = _strDayBColour
                        End If

                        ' hdnDay must be empty or numeric, or CDbl fails.
                        If hdnDay.Value <> "" Then
                            If intCounter = CDbl(hdnDay.Value) Then
                                anchorDate.Attributes("style") = "text-decoration:none; font-weight: bold; color:" & _strSelectedDColour
                                thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).BgColor = _strSelectedBColour
                            End If
                        End If

                        thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Controls.Add(anchorDate)

                        'to add events into the calendar, if any
                        If ContainEvent(intCYear, intCMonth, intCounter) <> "" Then
                            ' ContainEvent was already queried for the test above and runs again
                            ' here to get the list to split.
                            strSplit = Split(ContainEvent(intCYear, intCMonth, intCounter), ",")
                            ' Reads the list as ID and title pairs. With four entries UBound is 3,
                            ' so indexes 0 and 2 are visited and index + 1 holds each title.
                            ' Entries whose ID is not numeric are skipped.
                            For intIndex = 0 To UBound(strSplit) - 1 Step 2
                                If IsNumeric(strSplit(intIndex)) Then
                                    strLink = "Javascript:CmdViewEvent(" & strSplit(intIndex) & ");"

                                    hypLinkEvents = New HyperLink
                                    hypLinkEvents.CssClass = "style1"
                                    hypLinkEvents.Text = strSplit(intIndex + 1) & "<br>"
                                    hypLinkEvents.NavigateUrl = strLink
                                    ' The first link gets a leading line break so the titles start
                                    ' below the day number.
                                    If intIndex = 0 Then
                                        hypLinkEvents.Text = "<br>" & strSplit(intIndex + 1) & "<br>"
                                    End If

                                    thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Controls.Add(hypLinkEvents)
                                End If
                            Next

                            ' Uses the same unpadded year/month/day form as ContainEvent and
                            ' passes it to CmdShowEvents in client script.
                            strEventDate = intCYear & "/" & intCMonth & "/" & intCounter

                            hypLinkEvents = New HyperLink
                            hypLinkEvents.CssClass = "style1"
                            hypLinkEvents.Text = "<br>Show All"
                            hypLinkEvents.NavigateUrl = "Javascript:CmdShowEvents('" & strEventDate & "');"
                            thisTable.Rows(thisTable.Rows.Count - 1).Cells(0).Controls.Add(hypLinkEvents)
                        End If
                    End If
                    ' Advances for real days and for trailing padding alike.
                    intCounter = intCounter + 1
                End If
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intDays).NoWrap = False
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intDays).Align = "left"
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intDays).VAlign = "top"
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intDays).Width = strNewCellWidth
                ' Stays unset when no TableHeight is given.
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intDays).Height = strNewCellHeight
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intDays).Controls.Add(thisTable)
                intDays = intDays + 1
            Loop Until intDays > 6
        End While
    End Sub

    ''' <summary>
    ''' Returns the number of the month's last day. DateSerial rolls days past the month's end into
    ''' the next month, so each day from 28 to 31 is kept only while its month is unchanged. For
    ''' April, 31 becomes the first of May and the result is 30; for February in a non-leap year,
    ''' only 28 survives.
    ''' </summary>
    Function GetLastDay(ByVal datTheDate As Object) 'Returns the Last Date of the Month given a Date
        Dim intCounter, intEday, intMonth, intYear As Integer
        Dim datValue As String

        intMonth = Month(datTheDate)
        intYear = Year(datTheDate)
        intEday = 28
        'Loop from 28-31,
        For intCounter = intEday To 31
            ' Each candidate day is built with DateSerial and kept only if it still falls in the
            ' same month.
            datValue = DateSerial(intYear, intMonth, intCounter)
            If Month(datValue) = intMonth Then
                intEday = intCounter
            End If
        Next

        GetLastDay = intEday
    End Function

    ''' <summary>
    ''' Builds the keyword and category part of the list WHERE clause. It returns nothing when no
    ''' category is checked, and callers then treat the result as empty.
    ''' </summary>
    Public Function Get_Keywords() As String
        Dim intCounter, intLastWord, intLastCategory, intNumFields, intWord As Integer
        Dim strKeyWords As String
        Dim arrKeywords As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim strSearchFields(10), strSearchFor, strCategories As String
        Dim blnSplitWords As Boolean
        Dim strValue() As String
        Dim strCat() As String
        Dim intSearchValue As Integer

        ' Entries 1 to 8 of strSearchFields are searched; index 0 and the spare slots are not
        ' used.
        intNumFields = 8
        strSearchFields(1) = "EventTitle"
        strSearchFields(2) = "EventSummary"
        strSearchFields(3) = "EventLocation"
        strSearchFields(4) = "EventDetails"
        strSearchFields(5) = "EventLink"
        strSearchFields(6) = "EventEmail"
        strSearchFields(7) = "EventContact"
        strSearchFields(8) = "EventID"

        strSearchFor = txtKeyWords.Text
        ' A lstUsing value of 2 selects whole-phrase matching. A value of 1, any other number, or
        ' a non-numeric value selects split-word matching.
        If IsNumeric(lstUsing.Value) Then
            intSearchValue = CInt(lstUsing.Value)
            Select Case intSearchValue
                Case 1 'AND
                    intSearchValue = 1
                Case 2 'OR
                    intSearchValue = 2
                Case Else
                    intSearchValue = 1
            End Select
        Else
            intSearchValue = 1
        End If
        strCategories = Get_Categories()

        If strCategories <> "" Then
            ' Single quotes are doubled because the search text is placed inside SQL string
            ' literals.
            strSearchFor = Replace(strSearchFor, "'", "''")
            Select Case intSearchValue
                Case 1 'AND
                    blnSplitWords = True  'Ensures that Multiple Words will be searched for
                Case 2 'OR
                    blnSplitWords = False
                Case Else
                    blnSplitWords = True  'Ensures that Multiple Words will be searched for
            End Select


            If blnSplitWords = True Then
                ' Splitting "jazz band" on spaces gives two words. An empty search gives one empty
                ' word, which produces Like '%%' and so matches every non-null field.
                strValue = Split(strSearchFor, " ")
                intLastWord = UBound(strValue)
            Else
                intLastWord = 0
                ReDim strValue(0)
                strValue(0) = strSearchFor
            End If

            'To retrieve the category list
            intLastCategory = -1 'Set to -1 for start
            If strCategories <> "" Then
                strCat = Split(strCategories, ",")
                intLastCategory = UBound(strCat)
            End If

            ' Every word in every field is joined with Or. For "jazz band" the clause begins
            ' "(tbl_EventCalendar.EventTitle Like '%jazz%' Or tbl_EventCalendar.EventTitle Like
            ' '%band%' Or tbl_EventCalendar.EventSummary Like ..." and ends after EventID, so a
            ' single match anywhere qualifies a row.
            If intSearchValue = 1 Then 'setting default value
                strKeyWords = "("
                For intCounter = 1 To intNumFields
                    For intWord = 0 To intLastWord
                        strKeyWords = strKeyWords & "tbl_EventCalendar." & strSearchFields(intCounter) & " Like '%" & strValue(intWord) & "%'"
                        ' The Or between words is added only when there is more than one word and
                        ' not after the last word. The Or between fields is added after the inner
                        ' loop.
                        If (intWord <> intLastWord) And (intLastWord <> 0) Then
                            strKeyWords = strKeyWords & " Or "
                        End If
                    Next
                    If intCounter <> intNumFields Then
                        strKeyWords = strKeyWords & " Or "
                    End If
                Next
                strKeyWords = strKeyWords & ")"
            End If

            ' The whole phrase is compared without wildcards, so a field matches only if it equals
            ' the text, unless the user typed their own % or _.
            If intSearchValue = 2 Then
                strKeyWords = strKeyWords & "("
                For intCounter = 1 To intNumFields
                    strKeyWords = strKeyWords & "tbl_EventCalendar." & strSearchFields(intCounter) & " Like '" & strSearchFor & "'"
                    If intCounter <> intNumFields Then
                        strKeyWords = strKeyWords & " Or "
                    End If
                Next
                strKeyWords = strKeyWords & ")"
            End If

            ' Categories become an Or group appended with And: "2,5" gives " And
            ' (tbl_EventCalendar.CategoryID = 2 Or tbl_EventCalendar.CategoryID = 5)". Val turns
            ' each ID into a number.
            If intLastCategory <> -1 Then
                For intCounter = 0 To intLastCategory
                    If intCounter = 0 Then
                        strKeyWords = strKeyWords & " And (tbl_EventCalendar.CategoryID = " & Val(strCat(intCounter))
                    Else
                        strKeyWords = strKeyWords & " Or tbl_EventCalendar.CategoryID = " & Val(strCat(intCounter))
                    End If
                Next
                strKeyWords = strKeyWords & ")"
            End If
        End If
        Return strKeyWords
    End Function

    ''' <summary>
    ''' Returns a filter of the form " And (tbl_EventPublish.ItemID IN (...))" built from the
    ''' signed-in user's region and state codes. It returns nothing when there is no user row or
    ''' when neither code yields an entry.
    ''' </summary>
    Function Get_UserDefaultSites() As String
        Dim dtrInstitute As SqlDataReader
        Dim strDefault As String
        Dim blnOnce As Boolean = True

        ' Reuses the class-level strSQL field; ContainEvent relies on reading its own query before
        ' this runs.
        strSQL = "Select * From vew_UserDetails Where UserID = " & Session("UserID")
        dtrInstitute = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If dtrInstitute.Read Then
            If Not IsDBNull(dtrInstitute("RegionCode")) Then
                If dtrInstitute("RegionCode") <> "" Then
                    ' The region contributes only its own item ID. blnOnce then becomes false, so
                    ' the state below also contributes only its own ID.
                    strDefault = strDefault & ", " & Determine_PublishItemID(dtrInstitute("RegionCode"), False)
                    blnOnce = False
                End If
            End If
            If Not IsDBNull(dtrInstitute("StateCode")) Then
                ' State IDs go in front. With no region, blnOnce is still true and the state adds
                ' its item ID plus all its member IDs. If the state gives "4" and the region gives
                ' "9", the string becomes ", 4, 9", and Mid from position 3 drops the leading
                ' comma and space to leave "4, 9".
                strDefault = ", " & Determine_PublishItemID(dtrInstitute("StateCode"), blnOnce) & strDefault
            End If
            If strDefault <> "" Then strDefault = " And (tbl_EventPublish.ItemID IN (" & Mid(strDefault, 3) & "))"
        End If
        dtrInstitute.Close()
        dtrInstitute = Nothing
        Return strDefault
    End Function

    ''' <summary>
    ''' Looks up the publishing rows for a code. With RetrieveAllRegions true it returns the first
    ''' row's ItemID followed by every MemberID, for example "4, 11, 12"; with false it returns only
    ''' the first row's ItemID. It returns Nothing when the code has no rows.
    ''' </summary>
    Public Function Determine_PublishItemID(ByVal ItemCode As String, ByVal RetrieveAllRegions As Boolean) As String
        Dim intCounter As Integer
        Dim dtsPublishItem As DataSet
        Dim strPublishItem As String
        Dim strSQL As String

        strSQL = "Select MemberID, tbl_PublishingList.ItemID From tbl_PublishingGroupMembers " & _
                        "Inner Join tbl_PublishingList On tbl_PublishingList.ItemID = tbl_PublishingGroupMembers.ItemID " & _
                        "Where tbl_PublishingList.ItemCode = @ItemCode"
        dtsPublishItem = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, New SqlParameter("@ItemCode", ItemCode))
        If dtsPublishItem.Tables(0).Rows.Count > 0 Then 'Returns more than One Hit
            If RetrieveAllRegions = True Then
                For intCounter = 0 To dtsPublishItem.Tables(0).Rows.Count - 1
                    If intCounter = 0 Then
                        strPublishItem = dtsPublishItem.Tables(0).Rows(intCounter).Item("ItemID") & ", " & dtsPublishItem.Tables(0).Rows(intCounter).Item("MemberID") 'Return only 1
                    Else
                        strPublishItem = strPublishItem & ", " & dtsPublishItem.Tables(0).Rows(intCounter).Item("MemberID") 'Return only 1
                    End If
                Next
            Else
                ' intCounter has not been assigned on this path, so this reads row 0.
                strPublishItem = dtsPublishItem.Tables(0).Rows(intCounter).Item("ItemID") 'Return only 1
            End If
        End If
        Return strPublishItem
    End Function

    ''' <summary>
    ''' Returns the site ID followed by every member ID listed under it: site 7 with members 8 and 9
    ''' gives "7, 8, 9", and a site with no members gives "7". Show_Events_By_Page tests the result
    ''' with IsNumeric to choose between its two site filters.
    ''' </summary>
    Function Get_SubSiteID(ByVal SiteID As Integer) As String
        Dim intCounter As Integer
        Dim dtsPublishItem As DataSet
        Dim strPublishItem As String
        Dim strSQL As String

        strSQL = "Select MemberID From tbl_PublishingGroupMembers Where ItemID = " & SiteID
        dtsPublishItem = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        strPublishItem = SiteID.ToString
        For intCounter = 0 To dtsPublishItem.Tables(0).Rows.Count - 1
            strPublishItem = strPublishItem & ", " & dtsPublishItem.Tables(0).Rows(intCounter).Item("MemberID") 'To Return Multiple Values
        Next
        Return strPublishItem
    End Function

    ''' <summary>
    ''' Returns the ItemID of a group that lists SiteID as a member. With several rows the last one
    ''' read wins, and 0 is returned when there is none.
    ''' </summary>
    Function Get_MainSiteID(ByVal SiteID As Integer) As Integer
        Dim intCounter, intSiteID As Integer
        Dim dtsPublishItem As DataSet
        Dim strSQL As String

        strSQL = "Select ItemID From tbl_PublishingGroupMembers Where MemberID = " & SiteID
        dtsPublishItem = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        For intCounter = 0 To dtsPublishItem.Tables(0).Rows.Count - 1
            intSiteID = dtsPublishItem.Tables(0).Rows(intCounter).Item("ItemID") 'To Return Multiple Values
        Next
        Return intSiteID
    End Function

    Function Show_Events_By_Page(ByVal SortBy)
        Dim intCounter, intSort As Integer
        Dim strArrSort(6, 2) As String
        Dim dtsEventList As DataSet
        Dim arrParams(5) As SqlParameter
        Dim strSortImage As String
        Dim strWhere As String = ""

        Dim strVariableName As String
        Dim strSortFieldName As String
        Dim arrImages(6) As String
        Dim strSortValue As String
        Dim objLabel As Label

        ' Get_Keywords is evaluated twice here. Its result is non-empty only when at least one
        ' category is checked.
        If Get_Keywords() <> "" Then
            strWhere = " Where " & Get_Keywords()
            ' A SiteID filter takes priority over the user's default sites. The user filter
            ' applies only when no SiteID is set and the session holds a numeric UserID.
            If _intSiteID <> 0 Then
                If IsNumeric(Get_SubSiteID(_intSiteID)) Then
                    'Get all Categories for the Site without other subnodes
                    strWhere = strWhere & " And (ItemID IN (" & Get_SubSiteID(_intSiteID) & ")) "
                Else
                    'Get all categories in the parent and subnodes
                    strWhere = strWhere & " And (ItemID IN (" & Get_MainSiteID(_intSiteID) & ", " & Get_SubSiteID(_intSiteID) & ")) "
                End If
            Else
                If Not IsNothing(Session("UserID")) Then
                    If IsNumeric(Session("UserID")) Then
                        strWhere = strWhere & Get_UserDefaultSites()
                    End If
                End If
            End If
            If _intCategoryID <> 0 Then
                strWhere = strWhere & " And (tbl_EventCategory.CategoryID = " & _intCategoryID & ") "
            End If


            ' Every branch ends up requiring EventPublish = 1.
            strWhere = strWhere & " And (tbl_EventCalendar.EventPublish = 1)"
        Else
            ' Without keyword criteria the clause must start with " Where " itself, so each branch
            ' opens with Where and later conditions use And.
            If _intSiteID <> 0 Then
                If IsNumeric(Get_SubSiteID(_intSiteID)) Then
                    'Get all Categories for the Site without other subnodes
                    strWhere = strWhere & " Where (ItemID IN (" & Get_SubSiteID(_intSiteID) & ")) "
                Else
                    'Get all categories in the parent and subnodes
                    strWhere = strWhere & " Where (ItemID IN (" & Get_MainSiteID(_intSiteID) & ", " & Get_SubSiteID(_intSiteID) & ")) "
                End If
                If _intCategoryID <> 0 Then
                    strWhere = strWhere & " And (tbl_EventCategory.CategoryID = " & _intCategoryID & ") "
                End If

                strWhere = strWhere & " And (tbl_EventCalendar.EventPublish = 1)"
            Else
                If _intCategoryID <> 0 Then
                    strWhere = strWhere & " Where (tbl_EventCategory.CategoryID = " & _intCategoryID & ") "
                    strWhere = strWhere & " And (tbl_EventCalendar.EventPublish = 1)"
                Else
                    strWhere = strWhere & " Where (tbl_EventCalendar.EventPublish = 1)"
                End If
            End If
        End If

        ' The criteria text is passed as a parameter value, and the stored procedure is what
        ' applies it.
        arrParams(0) = New SqlParameter("@ReqCriteria", strWhere)
        arrParams(1) = New SqlParameter("@SortBy", Math.Abs(SortBy))
        hdnSortBy.Value = SortBy
        ' Zero or negative means descending.
        If SortBy < 1 Then
            arrParams(2) = New SqlParameter("@SortOrder", -1)
        Else
            arrParams(2) = New SqlParameter("@SortOrder", 1)
        End If
        arrParams(3) = New SqlParameter("@CurrentPage", txtPageNum.Value)
        arrParams(4) = New SqlParameter("@PageSize", _intRecordsPerPage)
        arrParams(5) = New SqlParameter("@TotalRecords", intTotalRecords)
        arrParams(5).Direction = ParameterDirection.Output

        dtsEventList = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Events_By_Page", arrParams)
        ' The output value is only available after the call has run, so intTotalRecords must be
        ' read here, not earlier.
        intTotalRecords = arrParams(5).Value    'Retrieve Total Record for Paging
        dgEventCalendar.DataSource = dtsEventList.Tables(0).DefaultView

        'Sort Order and values
        For intCounter = 1 To 6
            ' The current sort column's header link carries the negated value, so a second click
            ' reverses the order, and an arrow image shows the present direction. Other columns
            ' link to their own number, ascending. SortBy 3 makes the category header post -3 with
            ' the ascending image; SortBy -3 makes it post 3 with the descending image.
            If intCounter = Math.Abs(SortBy) Then
                intSort = CInt(SortBy * -1)
                If SortBy < 1 Then
                    strSortImage = "<img src=""" & "images/descending.gif" & """>"
                Else
                    strSortImage = "<img src=""" & "images/ascending.gif" & """>"
                End If
            Else
                intSort = intCounter
                strSortImage = ""
            End If

            strArrSort(intCounter, 1) = intSort
            strArrSort(intCounter, 2) = strSortValue
            arrImages(intCounter) = strSortImage
        Next

        'Getting the Page Counters State
        For intCounter = 0 To Request.Form.Count - 1
            ' Finds the full posted name of the dynamic sort field so the header script can write
            ' the chosen value back into it. The name is encoded for use inside a JavaScript
            ' string.
            strVariableName = Request.Form.Keys(intCounter)
            If InStr(strVariableName, "hdnCSortVal") <> 0 Then
                strSortFieldName = HttpUtility.JavaScriptStringEncode(strVariableName)
                Exit For
            End If
        Next

        ' Grid columns 0 to 3 use sort numbers 2 to 5, for title, category, start date and end
        ' date.
        If dtsEventList.Tables(0).Rows.Count > 0 Then
            dgEventCalendar.Columns(0).HeaderText = "<a href=""javascript:CmdSortValue('" & strArrSort(2, 1) & "', '" & strSortFieldName & "');""" & " title='Click to sort'>Event Title</a>&nbsp;<span class='footer1'>" & strArrSort(2, 2) & "</span>" & arrImages(2)
            dgEventCalendar.Columns(1).HeaderText = "<a href=""javascript:CmdSortValue('" & strArrSort(3, 1) & "', '" & strSortFieldName & "');""" & " title='Click to sort'>Event Category</a>&nbsp;<span class='footer1'>" & strArrSort(3, 2) & "</span>" & arrImages(3)
            dgEventCalendar.Columns(2).HeaderText = "<a href=""javascript:CmdSortValue('" & strArrSort(4, 1) & "', '" & strSortFieldName & "');""" & " title='Click to sort'>Start Date</a>&nbsp;<span class='footer1'>" & strArrSort(4, 2) & "</span>" & arrImages(4)
            dgEventCalendar.Columns(3).HeaderText = "<a href=""javascript:CmdSortValue('" & strArrSort(5, 1) & "', '" & strSortFieldName & "');""" & " title='Click to sort'>End Date</a>&nbsp;<span class='footer1'>" & strArrSort(5, 2) & "</span>" & arrImages(5)

            dgEventCalendar.DataBind()
        Else
            ' With no rows, the list is hidden and the outer table is emptied. The message is
            ' added only on postbacks.
            tblPager.Visible = False
            dgEventCalendar.Visible = False

            tblMainCalendar.Visible = True
            tblCalendar.Visible = False
            tblMainCalendar.Rows.Clear()

            If Page.IsPostBack Then
                objLabel = New Label
                objLabel.CssClass = "heading3"
                objLabel.Text = UCase("Sorry, no events found with search criteria.")
                tblMainCalendar.Rows.Add(New HtmlTableRow)
                tblMainCalendar.Rows(tblMainCalendar.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                tblMainCalendar.Rows(tblMainCalendar.Rows.Count - 1).Cells(0).Controls.Add(objLabel)
            End If
        End If
    End Function

    ''' <summary>
    ''' Formats each row of the event grid. Only data rows are touched; header, footer and other
    ''' item types pass through unchanged. Titles and categories are HTML-encoded, dates are
    ''' formatted by DateFormat with the configured region, and client handlers are attached for
    ''' hover, click and double-click.
    ''' </summary>
    Sub Check_Events(ByVal sender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim oDateFormat As New DateFormat
            Dim row As DataRowView
            Dim lblStartDate As Label
            Dim lblEndDate As Label

            oDateFormat.Region = intRegion
            row = objArgs.Item.DataItem
            lblStartDate = objArgs.Item.FindControl("lblStartDate")
            lblEndDate = objArgs.Item.FindControl("lblEndDate")
            objArgs.Item.Attributes("title") = "Double click to view details"
            objArgs.Item.Attributes("onMouseOver") = "this.style.cursor='hand'"
            objArgs.Item.Attributes("onClick") = "CmdRecordClick(this)"
            ' Double-click opens the event through CmdViewEvent with the row's EventID.
            objArgs.Item.Attributes("ondblClick") = "CmdViewEvent('" & row("EventID") & "')"
            objArgs.Item.Cells(0).Text = Server.HtmlEncode("" & row("EventTitle"))
            objArgs.Item.Cells(1).Text = Server.HtmlEncode("" & row("CategoryTitle"))
            lblStartDate.Text = oDateFormat.DisplayShortFormat(row("EventStartDate"))
            lblEndDate.Text = oDateFormat.DisplayShortFormat(row("EventEndDate"))
        End If
    End Sub

    ''' <summary>
    ''' Validates the page number, runs the query for the current sort, then updates the page labels
    ''' and hdnMaxPages from the returned total. The labels must be set after Show_Events_By_Page,
    ''' because intTotalRecords is filled there.
    ''' </summary>
    Function DoPaging()
        Dim intCounter, intSort As Integer
        Dim strKey, strSortBy As String

        tblMainCalendar.Visible = False
        tblPager.Visible = True

        tblPager.Width = _strTableWidth

        ' The sort value comes from the dynamic hidden field, found by the text in its name. When
        ' none is posted, or it is not numeric, the sort falls back to column 1 ascending.
        For intCounter = 0 To Request.Form.Count - 1
            strKey = Request.Form.Keys(intCounter)
            If InStr(strKey, "hdnCSortVal") <> 0 Then
                strSortBy = Request.Form(intCounter)
                Exit For
            End If
        Next

        If IsNumeric(strSortBy) Then
            hdnSortBy.Value = CInt(strSortBy)
        Else
            hdnSortBy.Value = 1
        End If

        If hdnSortBy.Value = "" Then
            intSort = 1
        ElseIf IsNumeric(hdnSortBy.Value) Then
            intSort = CInt(hdnSortBy.Value)
        End If

        ' A non-numeric page, or one below 1, becomes 1. A page above the count held in
        ' lblNumPages from the previous render reverts to the page shown then.
        If Not IsNumeric(txtPageNum.Value) Then
            txtPageNum.Value = 1
        ElseIf CInt(txtPageNum.Value) < 1 Then
            txtPageNum.Value = 1
        Else
            If IsNumeric(lblNumPages.Text) Then
                If CInt(txtPageNum.Value) > CInt(lblNumPages.Text) Then
                    txtPageNum.Value = lblPageNum.Text
                End If
            End If
        End If

        Show_Events_By_Page(intSort)

        lblPageNum.Text = txtPageNum.Value
        ' Math.Ceiling rounds partial pages up: 23 records at 10 per page give 3 pages, and 0
        ' records give 0.
        hdnMaxPages.Value = Math.Ceiling(intTotalRecords / _intRecordsPerPage)
        lblNumPages.Text = hdnMaxPages.Value
        lblNumRecords.Text = intTotalRecords.ToString
    End Function

    ''' <summary>
    ''' Steps back one page and clamps it between 1 and hdnMaxPages before DoPaging re-validates it
    ''' and queries.
    ''' </summary>
    Sub btnPrev_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrev.Click
        If IsNumeric(txtPageNum.Value) Then
            txtPageNum.Value = CInt(txtPageNum.Value) - 1

            If CInt(txtPageNum.Value) < 1 Then
                txtPageNum.Value = 1
            End If
            ' When hdnMaxPages is 0, the page becomes 0 here and DoPaging then raises it to 1.
            If CInt(txtPageNum.Value) > CInt(hdnMaxPages.Value) Then
                txtPageNum.Value = hdnMaxPages.Value
            End If
        End If

        DoPaging()
    End Sub

    ''' <summary>
    ''' Steps forward one page with the same clamping. On page 3 of 3, the page becomes 4 and is
    ''' clamped back to 3.
    ''' </summary>
    Sub btnNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNext.Click
        If IsNumeric(txtPageNum.Value) Then
            txtPageNum.Value = CInt(txtPageNum.Value) + 1

            If CInt(txtPageNum.Value) < 1 Then
                txtPageNum.Value = 1
            End If
            If CInt(txtPageNum.Value) > CInt(hdnMaxPages.Value) Then
                txtPageNum.Value = hdnMaxPages.Value
            End If
        End If

        DoPaging()
    End Sub

    ''' <summary>
    ''' Checks every category box and redraws the month. Checkbox IDs run from chkNewsCat_1 to
    ''' chkNewsCat_N, where N is the category count that Set_Categories stores in hdnNumCats.
    ''' </summary>
    Function Check_All_Search_CheckBoxes()
        Dim intCounter, intMaxValue As Integer
        Dim chkTemp As CheckBox
        Dim hdnCats As HtmlInputHidden

        tblPager.Visible = False
        dgEventCalendar.Visible = False

        hdnCats = Me.FindControl("hdnNumCats")
        If IsNumeric(hdnCats.Value) Then
            intMaxValue = CInt(hdnCats.Value)
        End If

        ' Each FindControl must succeed for every number up to the stored count, or setting
        ' Checked fails.
        For intCounter = 1 To intMaxValue
            chkTemp = Me.FindControl("chkNewsCat_" & intCounter.ToString)
            chkTemp.Checked = True
        Next

        ' Page_Load may already have drawn the calendar in this request, and CreateCalendar only
        ' appends rows, so the rows are cleared first to avoid a second copy.
        tblCalendar.Rows.Clear()
        CreateCalendar()
    End Function

    ''' <summary>
    ''' Mirrors Check_All_Search_CheckBoxes but unchecks every category box before redrawing the
    ''' month.
    ''' </summary>
    Sub btnClearAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearAll.Click
        Dim intCount, intCMax As Integer
        Dim chkTemp As CheckBox
        Dim hdnCats As HtmlInputHidden

        tblPager.Visible = False
        dgEventCalendar.Visible = False

        hdnCats = Me.FindControl("hdnNumCats")
        If IsNumeric(hdnCats.Value) Then
            intCMax = CInt(hdnCats.Value)
        End If

        For intCount = 1 To intCMax
            chkTemp = Me.FindControl("chkNewsCat_" & intCount.ToString)
            chkTemp.Checked = False
        Next

        tblCalendar.Rows.Clear()
        CreateCalendar()
    End Sub

    Sub btnSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click
        Check_All_Search_CheckBoxes()
    End Sub

    ''' <summary>
    ''' A search needs at least one checked category; otherwise the outer table is replaced with a
    ''' prompt. A valid search always restarts at page 1.
    ''' </summary>
    Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim objLabel As Label
        If Get_Categories() <> "" Then
            tblPager.Visible = True
            dgEventCalendar.Visible = True
            tblMainCalendar.Visible = False

            txtPageNum.Value = 1
            DoPaging()
        Else
            tblPager.Visible = False
            dgEventCalendar.Visible = False
            tblMainCalendar.Visible = True
            tblCalendar.Visible = False
            tblMainCalendar.Rows.Clear()

            objLabel = New Label
            objLabel.CssClass = "heading3"
            objLabel.Text = UCase("Please select a category before searching.")
            tblMainCalendar.Rows.Add(New HtmlTableRow)
            tblMainCalendar.Rows(tblMainCalendar.Rows.Count - 1).Cells.Add(New HtmlTableCell)
            tblMainCalendar.Rows(tblMainCalendar.Rows.Count - 1).Cells(0).Controls.Add(objLabel)
        End If
    End Sub

    ''' <summary>
    ''' Returns the category IDs of the checked boxes as a comma list, such as "2,5", read from the
    ''' hidden field paired with each checkbox. It is empty when none are checked.
    ''' </summary>
    Function Get_Categories() As String
        Dim intCounter, intMaxNumber As Integer
        Dim chkCategory As CheckBox
        Dim hdnCategory As HtmlInputHidden
        Dim strCategory As String = ""

        hdnCategory = Me.FindControl("hdnNumCats")
        If IsNumeric(hdnCategory.Value) Then
            intMaxNumber = CInt(hdnCategory.Value)
        End If

        ' Index i pairs chkNewsCat_i with hdnNewsCat_i, both created by AddCategoryRow during
        ' Init.
        For intCounter = 1 To intMaxNumber
            chkCategory = Me.FindControl("chkNewsCat_" & intCounter.ToString)
            hdnCategory = Me.FindControl("hdnNewsCat_" & intCounter.ToString)
            If chkCategory.Checked = True Then
                If strCategory = "" Then
                    strCategory = hdnCategory.Value
                Else
                    strCategory = strCategory & "," & hdnCategory.Value
                End If
            End If
        Next
        Return strCategory
    End Function

    'Function: Set_Categories() - Function responsible for setting all the categories
    Function Set_Categories()
        Dim dtsCategory As DataSet
        Dim strSQL, strTitle, strDescription, strCategoryID, strNewCatID, strNewCatTitle, strNewCatDescription As String
        Dim strNewCatID2, strNewCatTitle2, strNewCatDescription2 As String
        Dim intMaxCategory, intCount, intControl As Integer
        Dim hdnNumCats As HtmlInputHidden
        Dim tblCategories As HtmlTable
        Dim rowCategory As HtmlTableRow

        strNewCatID = ""
        strNewCatTitle = ""
        strNewCatDescription = ""
        strNewCatID2 = ""
        strNewCatTitle2 = ""
        strNewCatDescription2 = ""
        tblCategories = New HtmlTable
        tblCategories.ID = "tblCategories"
        tblCategories.Border = 0
        tblCategories.CellSpacing = 0
        tblCategories.CellPadding = 4
        tblCategories.Width = "500"
        tblCategories.Attributes.Add("style", "background-color:White;width:100%;border-collapse:collapse;")

        ' Reads all categories in ID order; the grid lists them two per row.
        strSQL = "SELECT CategoryID, CategoryTitle, CategoryDesc FROM tbl_EventCategory ORDER BY CategoryID"
        dtsCategory = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        intMaxCategory = dtsCategory.Tables(0).Rows.count
        intControl = 1

        For intCount = 0 To intMaxCategory - 1
            If Not IsDBNull(dtsCategory.Tables(0).Rows(intCount).Item("CategoryID")) Then
                strCategoryID = dtsCategory.Tables(0).Rows(intCount).Item("CategoryID")
            Else
                strCategoryID = ""
            End If
            If Not IsDBNull(dtsCategory.Tables(0).Rows(intCount).Item("CategoryTitle")) Then
                strTitle = dtsCategory.Tables(0).Rows(intCount).Item("CategoryTitle")
            Else
                strTitle = ""
            End If
            If Not IsDBNull(dtsCategory.Tables(0).Rows(intCount).Item("CategoryDesc")) Then
                strDescription = dtsCategory.Tables(0).Rows(intCount).Item("CategoryDesc")
            Else
                strDescription = ""
            End If

            ' Even indexes fill the left slot and odd indexes the right slot. A row is emitted
            ' after each odd index and after the last record, so three categories produce rows (1,
            ' 2) and (3, blank).
            If intCount Mod 2 = 0 Then
                strNewCatID = strCategoryID
                strNewCatTitle = strTitle
                strNewCatDescription = strDescription
            Else
                strNewCatID2 = strCategoryID
                strNewCatTitle2 = strTitle
                strNewCatDescription2 = strDescription
            End If

            If intCount Mod 2 <> 0 Or intCount = dtsCategory.Tables(0).Rows.Count - 1 Then
                rowCategory = AddCategoryRow(intControl, strNewCatID, strNewCatTitle, strNewCatDescription, strNewCatID2, strNewCatTitle2, strNewCatDescription2)
                tblCategories.Rows.Add(rowCategory)
                strNewCatID = ""
                strNewCatTitle = ""
                strNewCatDescription = ""
                strNewCatID2 = ""
                strNewCatTitle2 = ""
                strNewCatDescription2 = ""
                ' Each row consumes two control numbers, so the left box of row r is 2r - 1 and
                ' numbering stays contiguous: five categories give chkNewsCat_1 to chkNewsCat_5.
                intControl = intControl + 2
            End If
        Next
        dtsCategory = Nothing

        hdnNumCats = New HtmlInputHidden
        hdnNumCats.ID = "hdnNumCats"
        ' Get_Categories and the select and clear handlers read this count back as the upper bound
        ' of their loops.
        hdnNumCats.Value = intMaxCategory.ToString()
        plcCategories.Controls.Add(hdnNumCats)
        plcCategories.Controls.Add(tblCategories)
    End Function

    ''' <summary>
    ''' Builds one table row holding two checkbox-and-text pairs. A slot whose category ID is empty
    ''' gets no checkbox or hidden field, only its title text.
    ''' </summary>
    Function AddCategoryRow(ByVal intControlIndex As Integer, ByVal strCategoryID1 As String, ByVal strCategory1 As String, ByVal strCategoryDescription1 As String, ByVal strCategoryID2 As String, ByVal strCategory2 As String, ByVal strCategoryDescription2 As String) As HtmlTableRow
        ' Each name in a Dim with As New gets its own instance, so the two slots do not share
        ' controls.
        Dim hiddenCDetail, hiddenCDetail2 As New HtmlInputHidden
        Dim ckbCategory, ckbCategory2 As New CheckBox
        Dim tcCell, tcSpaceCell As HtmlTableCell

        If strCategoryID1 <> "" Then
            ckbCategory.ID = "chkNewsCat_" & intControlIndex.ToString
            hiddenCDetail.ID = "hdnNewsCat_" & intControlIndex.ToString
            hiddenCDetail.Value() = strCategoryID1
        End If
        If strCategoryID2 <> "" Then
            ckbCategory2.ID = "chkNewsCat_" & (intControlIndex + 1).ToString
            hiddenCDetail2.ID = "hdnNewsCat_" & (intControlIndex + 1).ToString
            hiddenCDetail2.Value() = strCategoryID2
        End If

        Dim rowCategories As New HtmlTableRow
        rowCategories.BgColor = "#ffffff"
        rowCategories.BorderColor = "#cccccc"
        rowCategories.Attributes.Add("class", "style1")

        tcSpaceCell = New HtmlTableCell
        tcSpaceCell.Align = "left"
        tcSpaceCell.VAlign = "top"
        tcSpaceCell.Width = "20"
        tcSpaceCell.InnerHtml = ""
        If strCategoryID1 <> "" Then
            tcSpaceCell.Controls.Add(ckbCategory)
            tcSpaceCell.Controls.Add(hiddenCDetail)
        End If
        rowCategories.Cells.Add(tcSpaceCell)

        'Add Titles and Category
        tcCell = New HtmlTableCell
        tcCell.Align = "left"
        tcCell.VAlign = "top"
        tcCell.Width = "230"
        ' The title and description are HTML-encoded before being placed in the cell markup.
        tcCell.InnerHtml = "<b>" & Server.HtmlEncode(strCategory1) & "</b><br>" & Server.HtmlEncode(strCategoryDescription1)
        rowCategories.Cells.Add(tcCell)

        'Add Spaces
        tcSpaceCell = New HtmlTableCell
        tcSpaceCell.Align = "left"
        tcSpaceCell.VAlign = "top"
        tcSpaceCell.Width = "20"
        tcSpaceCell.InnerHtml = ""
        If strCategoryID2 <> "" Then
            tcSpaceCell.Controls.Add(ckbCategory2)
            tcSpaceCell.Controls.Add(hiddenCDetail2)
        End If
        rowCategories.Cells.Add(tcSpaceCell)

        'Add Titles and Category
        tcCell = New HtmlTableCell
        tcCell.Align = "left"
        tcCell.VAlign = "top"
        tcCell.Width = "230"
        tcCell.InnerHtml = "<b>" & Server.HtmlEncode(strCategory2) & "</b><br>" & Server.HtmlEncode(strCategoryDescription2)
        rowCategories.Cells.Add(tcCell)

        Return rowCategories
    End Function

    ''' <summary>
    ''' Advances one month, wrapping December to January of the next year, clears the selected day
    ''' and redraws. A non-numeric month resets to today's month and year and selects today.
    ''' </summary>
    Sub Month_Next() 'Ensure that we are on the First Page of the Paging
        tblPager.Visible = False
        dgEventCalendar.Visible = False

        If IsNumeric(hdnMonth.Value) Then
            If CDbl(hdnMonth.Value) < 12 Then 'Move onto the Next Month
                hdnMonth.Value = CDbl(hdnMonth.Value) + 1
                hdnDay.Value = ""
            Else
                hdnDay.Value = ""
                hdnMonth.Value = 1 'Move onto the NEXT YEAR
                hdnYear.Value = CDbl(hdnYear.Value) + 1
            End If
        Else
            hdnMonth.Value = Month(Date.Now)
            hdnYear.Value = Year(Date.Now)
            hdnDay.Value = Microsoft.VisualBasic.Day(Date.Now)
        End If
        CreateCalendar()
    End Sub

	''' <summary>
	''' Goes back one month, wrapping January to December of the previous year; otherwise it behaves
	''' like Month_Next.
	''' </summary>
	Sub Month_Previous() 'Ensure that we are on the First Page of the Paging
		tblPager.Visible = False
		dgEventCalendar.Visible = False

		If IsNumeric(hdnMonth.Value) Then
			If CDbl(hdnMonth.Value) > 1 Then 'Move back to the Previous Month
				hdnMonth.Value = CDbl(hdnMonth.Value) - 1
				hdnDay.Value = ""
			Else
				hdnDay.Value = ""
				hdnMonth.Value = 12 'Move back to the Previous Year
				hdnYear.Value = CDbl(hdnYear.Value) - 1
			End If
		Else
			hdnMonth.Value = Month(Date.Now)
			hdnYear.Value = Year(Date.Now)
			hdnDay.Value = Microsoft.VisualBasic.Day(Date.Now)
		End If
		CreateCalendar()
	End Sub
End Class
