' Builds the page that shows one roster a week at a time. The table has a header row of weekday
' dates, a row of editable day notes, and one row per shift whose day cells list the staff
' assigned to that shift, weekday and week. On first load Page_Load checks the session user, reads
' the roster period into hidden fields and works out how many week pages it spans; on postback it
' moves the page number by the direction field and clamps it. Before rendering a postback it may
' call CheckInitialData, which fills empty future shift cells with available staff up to each
' shift's minimum. Setup_WeekDayRosterView then rebuilds the table and calls GetStaffName for each
' working cell to add names, delete links and reassign, lock, MAX or N/A markers. State between
' requests lives in the hidden fields, and intPageNum must be set before any query or layout
' method runs because they all derive dates and week numbers from it.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data

Public Class Roster
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Rebuilt from scratch on every request by Setup_WeekDayRosterView; GetStaffName also
    ''' recolours a cell in its last row, so the row under construction must be the last one when
    ''' that method runs.
    ''' </summary>
    Protected WithEvents tblRoster As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Roster start date in the region's short display format, filled by GetRosterDetails on first
    ''' load and read back on every postback; every date on the page is derived from it.
    ''' </summary>
    Protected WithEvents hdnSDate As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Roster end date, inclusive: the day count in Page_Load adds one day to it before taking the
    ''' difference.
    ''' </summary>
    Protected WithEvents hdnEDate As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set from the RosterID query string on first load; every query method converts it with CInt,
    ''' so it must hold a number before any of them runs.
    ''' </summary>
    Protected WithEvents hdnRosterID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Hidden when the page count works out to zero.
    ''' </summary>
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' Current week page as the user sees it; on postback it is the base to which hdnDir is added.
    ''' </summary>
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lblPeriod As System.Web.UI.WebControls.Label
    Protected WithEvents hdnLocationID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents pgeBody As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' On first load it briefly holds whole weeks only, then the end of Page_Load overwrites it
    ''' with the full page count, which the next postback reads as both the maximum page and the
    ''' total.
    ''' </summary>
    Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Step added to the page number on postback; reset to 0 at the end of every load, so a later
    ''' postback without navigation stays on the same page.
    ''' </summary>
    Protected WithEvents hdnDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnViewType As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents radAll As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents radWeekdays As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents radWeekends As System.Web.UI.HtmlControls.HtmlInputRadioButton
    ''' <summary>
    ''' Emptied at the end of every load; a postback in which it is still not numeric triggers the
    ''' auto-fill in CheckInitialData.
    ''' </summary>
    Protected WithEvents hdnRefresh As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Validate and auto-create are hidden from users who are neither Admin nor SuperUser, and
    ''' auto-create also in the single-staff view.
    ''' </summary>
    Protected WithEvents btnValidate As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnAutoCreate As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnReport As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' Roster days left over after whole weeks (day count Mod 7); a positive value becomes the
    ''' column count of the last page.
    ''' </summary>
    Protected WithEvents hdnRemainder As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Staff id from the StaffID query string; when it is numeric the page shows only that member's
    ''' assignments and checks their availability for empty cells.
    ''' </summary>
    Protected WithEvents hdnRStaffID As System.Web.UI.HtmlControls.HtmlInputHidden

    'Display Variables
    Private blnShowFullName As Boolean = System.Configuration.ConfigurationSettings.AppSettings("ShowFullName")
    ''' <summary>
    ''' Read by GetStaffName: with ShowFullName on, NameOrder 1 gives "First Last" and any other
    ''' value gives "Last, First"; with it off the name is the first name and the last name's
    ''' initial.
    ''' </summary>
    Private intNameOrder As Integer = System.Configuration.ConfigurationSettings.AppSettings("NameOrder")
    ''' <summary>
    ''' When on, GetStaffName appends a non-null EmployeeID in brackets after the name.
    ''' </summary>
    Private blnShowEmployeeID As Boolean = System.Configuration.ConfigurationSettings.AppSettings("ShowEmployeeID")

    'Rule Definitions
    Public intEnableRules As Integer = System.Configuration.ConfigurationSettings.AppSettings("EnableRules")

    'DATE FORMAT VARIABLES**' Change this value for each region that this application is being setting up
    Private intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")

    'Database Variables
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Shared by InitialiseDefaultData, GetStaffName, CountStaffOnShift, Count_Location and
    ''' StaffAvailability, and each of them overwrites it; GetStaffName runs its own query before
    ''' calling the other two, so the overwrite does not disturb its result.
    ''' </summary>
    Private strSQL As String
    ''' <summary>
    ''' Set only by Count_Location, together with objLocationDataSet.
    ''' </summary>
    Private intLocationCount As Integer
    Private objLocationDataSet As DataSet

    'Variables
    Private intMaxPages As Integer = 0
    ''' <summary>
    ''' One week per record, so the page count computed at the end of Page_Load equals the record
    ''' count.
    ''' </summary>
    Private intPageSize As Integer = 1
    ''' <summary>
    ''' 1-based week page. InitialiseDefaultData, GetStaffName, CountStaffOnShift and the notes use
    ''' it as WeekNum, and the layout methods offset the start date by (intPageNum - 1) * 7 days.
    ''' </summary>
    Private intPageNum As Integer = 1
    ''' <summary>
    ''' Number of week pages, counting a final partial week; Setup_WeekDayRosterView treats
    ''' intPageNum equal to it as the last page.
    ''' </summary>
    Private intTotalRecords As Integer = 0
    ''' <summary>
    ''' Stays 0 when hdnDir is not numeric, which leaves the page unchanged.
    ''' </summary>
    Private intDirection As Integer
    Private intRemainder As Integer = 0
    ''' <summary>
    ''' Page-wide formatter; Page_Load sets its Region before any date conversion, so every method
    ''' that uses it depends on Page_Load having run first.
    ''' </summary>
    Private objDateFormat As New DateFormat
    ''' <summary>
    ''' True for Admin and SuperUser; GetStaffName shows reassign and delete controls only when it
    ''' is set.
    ''' </summary>
    Private blnAdmin As Boolean = False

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
    ''' The order is fixed: set the region, check the user, settle the page number, optionally
    ''' auto-fill, then build the table and the pager labels, because each later step reads values
    ''' set by the earlier ones.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here
        objDateFormat.Region = intRegion

        ' A missing session user is redirected away; Response.Redirect with one argument ends the
        ' response, so the code below does not run for that request.
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001") 'SessionID or UserID Does Not Exist
        Else
            ' Admin and SuperUser get the admin controls; anyone else keeps blnAdmin False and
            ' loses the validate and auto-create buttons.
            If Session("ERS_USER").UserType = UserType.Admin Or Session("ERS_USER").UserType = UserType.SuperUser Then
                blnAdmin = True
            Else
                btnAutoCreate.Visible = False
                btnValidate.Visible = False
            End If
        End If

        ' First request only: read the query string, load the roster dates and work out how many
        ' week pages the period spans.
        If Not Page.IsPostBack Then   'do the following first time displaying page only
            'Set Date Values
            If IsNumeric(Request.QueryString("StaffID")) Then
                ' A numeric StaffID switches the page to the single-staff view.
                hdnRStaffID.Value = CInt(Request.QueryString("StaffID"))
                btnAutoCreate.Visible = False
            End If

            If IsNumeric(Request.QueryString("RosterID")) Then
                ' GetRosterDetails must run before the date arithmetic below, because it fills
                ' hdnSDate and hdnEDate.
                hdnRosterID.Value = CInt(Request.QueryString("RosterID"))
                GetRosterDetails()
            End If

            Dim dtEndDate As DateTime
            dtEndDate = objDateFormat.CorrectFormat(hdnEDate.Value)
            lblPeriod.Text = hdnSDate.Value & " - " & hdnEDate.Value
            Dim intNumDays As Integer
            ' Inclusive day count: adding a day to the end makes a roster from the 1st to the 10th
            ' give 10 days, not 9.
            intNumDays = DateDiff("d", objDateFormat.CorrectFormat(hdnSDate.Value), dtEndDate.AddDays(1))
            If intNumDays > 7 Then
                ' Whole weeks only: 10 days stores 1.
                hdnMaxPages.Value = CStr(intNumDays \ 7)
            Else
                ' Seven days or fewer fit on a single page.
                hdnMaxPages.Value = CStr(1)
            End If

            ' Example: 10 days leave 3, so the last page shows 3 columns; 7 or 14 days leave 0,
            ' which keeps seven columns; a 5-day roster leaves 5, so its only page shows 5
            ' columns.
            hdnRemainder.Value = CStr(intNumDays Mod 7)

            ' For 10 days that is 1, and the remainder of 3 below adds a second page. For 14
            ' days it is 2 with remainder 0, so there are 2 pages.
            intTotalRecords = CInt(hdnMaxPages.Value)

            ' The extra partial page is added only for rosters longer than a week; a shorter
            ' roster already has its single page, and its remainder still sets that page's column
            ' count.
            If intNumDays > 7 Then
                If IsNumeric(hdnRemainder.Value) Then
                    If CInt(hdnRemainder.Value) > 0 Then
                        intTotalRecords = intTotalRecords + 1
                    End If
                End If
            End If

            ' First load skips CheckInitialData, so no staff are auto-assigned until a postback.
            Call Setup_WeekDayRosterView()
            ' First load also runs the client cmdToggle before initServices; postbacks run
            ' initServices only.
            pgeBody.Attributes("onload") = "cmdToggle();initServices();"
        Else

            ' After the first load hdnMaxPages holds the full page count written at the end of
            ' Page_Load, so the maximum and the total are the same value here.
            intMaxPages = CInt(hdnMaxPages.Value)
            intTotalRecords = CInt(hdnMaxPages.Value)
            ' A blank or non-numeric page box falls back to page 1.
            If Not IsNumeric(txtPageNum.Value) Then txtPageNum.Value = 1
            intPageNum = CInt(txtPageNum.Value)
            If IsNumeric(hdnDir.Value) Then
                intDirection = CInt(hdnDir.Value)
            End If

            ' Example: page box 2 with hdnDir -1 gives page 1; page box 2 with hdnDir 1 on a
            ' 2-page roster gives 3, which the clamp below lowers back to 2.
            intPageNum = CDbl(txtPageNum.Value) + intDirection

            ' Clamping to 1 .. intMaxPages keeps the date offsets and WeekNum inside the roster.
            If intPageNum < 1 Then
                intPageNum = 1
            End If

            If intPageNum > intMaxPages Then
                intPageNum = intMaxPages
            End If

            lblPeriod.Text = hdnSDate.Value & " - " & hdnEDate.Value

            ' Auto-fill runs before the table build, so staff it adds appear in this render.
            If Not IsNumeric(hdnRefresh.Value) Then
                Call CheckInitialData()
            End If
            Call Setup_WeekDayRosterView()
            pgeBody.Attributes("onload") = "initServices();"
        End If

        lblPageNum.Text = intPageNum.ToString
        ' With one week per record this is simply intTotalRecords; it is written back to
        ' hdnMaxPages for the next postback.
        intMaxPages = System.Math.Ceiling(intTotalRecords / intPageSize)
        lblNumPages.Text = intMaxPages.ToString
        lblNumRecords.Text = intTotalRecords.ToString
        txtPageNum.Value = intPageNum.ToString
        hdnMaxPages.Value = intMaxPages.ToString
        hdnDir.Value = "0"
        ' Hides the pager when no pages are counted.
        If intMaxPages = 0 Then
            tblPager.Visible = False
        End If

        ' Cleared so that the next postback auto-fills unless client script puts a number here
        ' first.
        hdnRefresh.Value = ""
        ' Evaluates any data-binding expressions in the page markup.
        Me.Page.DataBind()

    End Sub

    ''' <summary>
    ''' Walks every shift of the roster and every day column of the current page, and asks
    ''' InitialiseDefaultData to fill the cells whose shift runs on that weekday. The table rows it
    ''' adds are discarded when Setup_WeekDayRosterView clears tblRoster.
    ''' </summary>
    Public Function CheckInitialData()

        'Purpose to display the Roster information for the selected period
        Dim arrRosterParams(1) As SqlClient.SqlParameter
        Dim dtStartDate As DateTime
        Dim intDayNo As Integer
        Dim intLocationID, intShiftID, intMinStaff, intMaxStaff As Integer
        Dim strStartTime, strEndTime As String
        Dim blnIsCoordinatorShift As Boolean = False
        Dim ds As DataSet
        Dim intShiftRow As Integer

        ' Same two parameters as Setup_WeekDayRosterView builds, so both methods see the same
        ' shifts for the current view type.
        arrRosterParams(0) = New SqlClient.SqlParameter("@RosterID", CInt(hdnRosterID.Value))
        If IsNumeric(hdnViewType.Value) Then
            arrRosterParams(1) = New SqlClient.SqlParameter("@ViewType", CInt(hdnViewType.Value))
        Else
            ' A non-numeric view type sends @ViewType declared as BigInt, with no value set here.
            arrRosterParams(1) = New SqlClient.SqlParameter("@ViewType", SqlDbType.BigInt)
        End If

        'Get Start Date
        dtStartDate = objDateFormat.CorrectFormat(hdnSDate.Value)

        ' One row per shift, carrying its location, staff limits, times and coordinator flag.
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_ShiftTimes_ByDayView", arrRosterParams)

        For intShiftRow = 0 To ds.Tables(0).Rows.Count - 1
            ' Reset to the roster start's weekday (Monday = 1 .. Sunday = 7) for each shift; every
            ' page starts a whole number of weeks later, so this is also the weekday of the page's
            ' first column.
            intDayNo = Weekday(dtStartDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday)

            ' Each shift's own flag, as Setup_WeekDayRosterView reads it.
            If Not IsDBNull(ds.Tables(0).Rows(intShiftRow)("IsCoordinatorShift")) Then
                blnIsCoordinatorShift = ds.Tables(0).Rows(intShiftRow)("IsCoordinatorShift")
            Else
                blnIsCoordinatorShift = False
            End If

            intLocationID = ds.Tables(0).Rows(intShiftRow)("fkLocationID")
            intShiftID = ds.Tables(0).Rows(intShiftRow)("fkShiftID")
            ' Only the minimum staff count is passed on; it sets how many slots are filled.
            intMinStaff = ds.Tables(0).Rows(intShiftRow)("MinNoOfStaff")
            intMaxStaff = ds.Tables(0).Rows(intShiftRow)("MaxNoOfStaff")

            ' Times are formatted as long-time strings so that InitialiseDefaultData can append
            ' them to a date string.
            strStartTime = FormatDateTime(CDate(ds.Tables(0).Rows(intShiftRow)("StartTime")), Microsoft.VisualBasic.DateFormat.LongTime)
            strEndTime = FormatDateTime(CDate(ds.Tables(0).Rows(intShiftRow)("EndTime")), Microsoft.VisualBasic.DateFormat.LongTime)

            tblRoster.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)

            Dim intCt As Integer
            ' Up to seven days, fewer on a last page that ends with the roster.
            For intCt = 1 To Math.Min(7, DateDiff("d", dtStartDate, objDateFormat.CorrectFormat(hdnEDate.Value)) + 1 - (intPageNum - 1) * 7)
                ' Weekdays on which the shift does not run are skipped, so no staff are added to
                ' cells that render grey.
                If DayShiftExists(intShiftID, intDayNo) = True Then
                    Call InitialiseDefaultData(intShiftID, intDayNo, intCt, intMinStaff, strStartTime, strEndTime, blnIsCoordinatorShift)
                End If

                ' Wraps Sunday (7) back to Monday (1) so the weekday stays in step with the
                ' column.
                If intDayNo = 7 Then
                    intDayNo = 0
                End If
                intDayNo = intDayNo + 1
            Next
        Next

    End Function

    ''' <summary>
    ''' Fills one empty future cell. If nobody is assigned to this shift, weekday and week, and the
    ''' day is neither past nor a holiday, it asks the stored procedure for an available staff
    ''' member once per required slot and assigns the one returned to that slot number.
    ''' </summary>
    Public Function InitialiseDefaultData(ByVal ShiftID As Integer, ByVal WeekDayID As Integer, ByVal DayColumn As Integer, ByVal MinStaffReq As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal IsCoordinatorShift As Boolean)

        Dim StartDate As DateTime

        StartDate = objDateFormat.CorrectFormat(hdnSDate.Value)
        ' Start of the current page: for a roster starting on a Monday, page 3 begins 14 days
        ' later.
        StartDate = StartDate.AddDays((intPageNum - 1) * 7)

        ' Date of this column: DayColumn 1 is the page start, so column 3 on page 3 falls 16 days
        ' after the roster start.
        Dim strShortDate As String = objDateFormat.DisplayShortFormat(StartDate.AddDays(DayColumn - 1))
        ' Today's date, run through the same display and parse formats as the cell's date so the
        ' two compare alike.
        Dim strCurrentDate As String = objDateFormat.CorrectFormat(objDateFormat.DisplayShortFormat(Date.Now))

        ' Prefixes the shift's times with the cell's date, giving date-and-time strings for the
        ' procedure.
        StartDateTime = strShortDate & " " & StartDateTime
        EndDateTime = strShortDate & " " & EndDateTime

        ' Returns one row per staff member already assigned; only whether any row comes back is
        ' used.
        strSQL = "Select DISTINCT Count(pkStaffID) As NumRec From tbl_VERSRosterShift" & _
                " INNER JOIN tbl_VERSStaffMember ON tbl_VERSStaffMember.pkStaffID = tbl_VERSRosterShift.fkStaffID" & _
                " INNER JOIN tbl_VERSDayShift ON tbl_VERSDayShift.fkShiftID = tbl_VERSRosterShift.fkShiftID " & _
                " Where fkRosterID = " & CInt(hdnRosterID.Value) & _
                " And tbl_VERSRosterShift.fkShiftID = " & ShiftID & _
                " And tbl_VERSRosterShift.WeekDay = " & WeekDayID & _
                " And WeekNum = " & intPageNum & _
                " Group By pkStaffID"
        Dim cntr As Integer = 1
        Dim dr As SqlClient.SqlDataReader
        Dim dr2 As SqlClient.SqlDataReader
        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        ' Only a cell with nobody assigned is auto-filled; a cell with even one person is left
        ' alone.
        If dr.Read = False Then
            'Record Does Not Exist for the staff member, so check if the date is not in the past then insert the default values
            If DateDiff("n", objDateFormat.CorrectFormat(strShortDate), strCurrentDate) <= 0 Then
                ' Holiday dates get no default staff; IsPublicHoliday returns an empty string for
                ' a working day.
                If IsPublicHoliday(strShortDate) = "" Then
                    ' One attempt per slot, numbered 1 to MinStaffReq; a minimum of 0 or less
                    ' makes no attempt.
                    While cntr <= MinStaffReq

                        'Insert the Default Values & get the EMPTY STAFF including EMPTY ROW
                        Dim arrRosterShiftParams(8) As SqlClient.SqlParameter

                        arrRosterShiftParams(0) = New SqlClient.SqlParameter("@WeekNum", intPageNum)
                        arrRosterShiftParams(1) = New SqlClient.SqlParameter("@RosterID", CInt(hdnRosterID.Value))
                        arrRosterShiftParams(2) = New SqlClient.SqlParameter("@ShiftID", ShiftID)
                        arrRosterShiftParams(3) = New SqlClient.SqlParameter("@WeekDay", WeekDayID)
                        arrRosterShiftParams(4) = New SqlClient.SqlParameter("@FullName", "")
                        arrRosterShiftParams(5) = New SqlClient.SqlParameter("@StartTime", objDateFormat.CorrectFormat(StartDateTime))
                        arrRosterShiftParams(6) = New SqlClient.SqlParameter("@EndTime", objDateFormat.CorrectFormat(EndDateTime))
                        arrRosterShiftParams(7) = New SqlClient.SqlParameter("@CoordinatorShift", IsCoordinatorShift)
                        arrRosterShiftParams(8) = New SqlClient.SqlParameter("@Casual", False)

                        ' Each slot runs its own query, and only the first row returned is used.
                        dr2 = SqlHelper.ExecuteReader(strConnect, CommandType.StoredProcedure, "sp_GetAvailableStaffMembers", arrRosterShiftParams)

                        ' When no one is available the slot stays empty, but the counter still
                        ' moves on to the next slot.
                        If dr2.Read Then
                            Dim objTempStaff As New wsStaffMember
                            ' The loop counter is passed as the slot number, so a member added on
                            ' the second pass takes slot 2.
                            objTempStaff.AddStaffToRosterShift(CInt(hdnRosterID.Value), CInt(dr2("pkStaffID")), ShiftID, intPageNum, WeekDayID, cntr)
                        End If
                        ' Each reader is closed within its iteration, so readers are not left open
                        ' across the loop.
                        dr2.Close()
                        dr2 = Nothing
                        cntr = cntr + 1
                    End While
                End If
            End If
        End If
        dr.Close()
        dr = Nothing
    End Function

    ''' <summary>
    ''' Returns the title of a published non-working event at the roster's location whose date range
    ''' covers the given date, or an empty string when there is none; with several matches the first
    ''' row read wins.
    ''' </summary>
    Public Function IsPublicHoliday(ByVal CurrentDate As String) As String
        Dim strHoliday As String = ""
        Dim dfDateFormat As New DateFormat
        dfDateFormat.Region = intRegion
        ' The date string is converted by a formatter for the page's region before it goes into
        ' the SQL text.
        Dim strRosterDate As String = dfDateFormat.CorrectFormat(CurrentDate)
        Dim strSQL As String
        strSQL = "SELECT DISTINCT dbo.tbl_EventCalendar.EventTitle " & _
                "From dbo.tbl_EventCalendar INNER JOIN dbo.tbl_EventPublish " & _
                "ON dbo.tbl_EventCalendar.EventID = dbo.tbl_EventPublish.EventID " & _
                "INNER JOIN dbo.tbl_VERSRoster " & _
                "ON dbo.tbl_EventPublish.ItemID = dbo.tbl_VERSRoster.fkLocationID  " & _
                "WHERE (dbo.udf_DateBetween('" & strRosterDate & "', EventStartDate, EventEndDate) = 1) " & _
                "AND NonWorkingEvent = 1 And EventPublish = 1 " & _
                "AND pkRosterID = " & CInt(hdnRosterID.Value)

        Dim dr As SqlClient.SqlDataReader
        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If dr.Read() = True Then
            strHoliday = dr("EventTitle")
        End If
        dr.Close()
        dr = Nothing
        Return strHoliday
    End Function


    ''' <summary>
    ''' Loads the roster record for hdnRosterID and stores its start and end dates, in the region's
    ''' short format, and its location id in hidden fields, where later requests read them back.
    ''' </summary>
    Public Function GetRosterDetails()

        'Purpose to display the Roster information for the selected period
        Dim dfDateFormat As New DateFormat
        dfDateFormat.Region = intRegion

        Dim objRoster As New RosterDetails

        objRoster.RosterID = CInt(hdnRosterID.Value)
        objRoster.GetRosterInfo()

        hdnSDate.Value = dfDateFormat.DisplayShortFormat(objRoster.StartDate)
        hdnEDate.Value = dfDateFormat.DisplayShortFormat(objRoster.EndDate)
        hdnLocationID.Value = CStr(objRoster.LocationID)

        objRoster = Nothing

    End Function

    ''' <summary>
    ''' Clears and rebuilds the roster table for the current page: a date header row, a notes row,
    ''' then a row per shift with a cell for each day. The view type hides columns, holidays and
    ''' days a shift does not run get coloured empty cells, and every other day cell gets a staff
    ''' table from GetStaffName.
    ''' </summary>
    Public Function Setup_WeekDayRosterView()

        ' Seven day columns, unless this is the last page and ends in a partial week.
        Dim intDayCount As Integer = 7
        Dim StartDate As DateTime
        Dim intWeekDay As Integer
        Dim blnIsCoordinatorShift As Boolean = False
        Dim intLocationID, intShiftID, intMinStaff, intMaxStaff As Integer
        Dim strStartTime, strEndTime As String

        'Clear any data inside the roster table
        tblRoster.Controls.Clear()

        StartDate = objDateFormat.CorrectFormat(hdnSDate.Value)
        ' Page start: page 2 of a roster starting on the 1st begins on the 8th.
        StartDate = StartDate.AddDays((intPageNum - 1) * 7)

        ' Example: a 10-day roster has 2 pages and remainder 3, so page 2 shows 3 day columns; a
        ' 5-day roster has 1 page and remainder 5.
        If intPageNum = intTotalRecords Then
            If IsNumeric(hdnRemainder.Value) Then
                If CInt(hdnRemainder.Value) > 0 Then
                    intDayCount = CInt(hdnRemainder.Value)
                End If
            End If
        End If

        Dim intCounter As Integer

        ' Pass 0 builds the weekday and date header row, pass 1 the notes row.
        For intCounter = 0 To 1
            'create rows for the schedule table
            intWeekDay = Weekday(StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
            tblRoster.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)
            Dim intCt As Integer

            ' Inclusive bound: cell 0 is the caption and cells 1 to intDayCount are the days, so
            ' intCt always indexes the cell just added.
            For intCt = 0 To intDayCount
                If intCounter = 0 Then
                    'Display WeekDay Names Here
                    If intCt = 0 Then 'column 0 displays just blank
                        Dim lblSpace As New Label
                        lblSpace.CssClass = "style1"
                        lblSpace.Text = "&nbsp;"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Align = "left"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).VAlign = "middle"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = "130"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).NoWrap = True
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = True
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Controls.Add(lblSpace)

                    Else
                        Dim lblDate As New Label
                        lblDate.CssClass = "bold1"
                        ' The span id carries the weekday number, which is distinct for each
                        ' column because a page covers at most seven consecutive days.
                        lblDate.Text = WeekdayName(intWeekDay, False, Microsoft.VisualBasic.FirstDayOfWeek.Monday) & "<br><span id=" & """" & "lblDate" & intWeekDay & """" & " class=" & """" & "style1" & """" & ">" & objDateFormat.DisplayShortFormat(StartDate.AddDays(intCt - 1)) & "</span>"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Align = "center"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).VAlign = "middle"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).NoWrap = False
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = True
                        ' Integer division gives 14%; the weekday-only and weekend-only views
                        ' widen the cells to 20% and 50%.
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = (100 \ 7).ToString & "%"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Controls.Add(lblDate)

                        Dim intWeekViewCriteria As Integer
                        If IsNumeric(hdnViewType.Value) Then
                            intWeekViewCriteria = CInt(hdnViewType.Value)
                            ' View 1 hides Saturday (6) and Sunday (7).
                            If intWeekViewCriteria = 1 Then 'Weekdays
                                If intWeekDay = 6 Or intWeekDay = 7 Then
                                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = False
                                End If
                                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = (100 \ 5).ToString & "%"
                            ElseIf intWeekViewCriteria = 2 Then 'Weekends
                                If intWeekDay = 1 Or intWeekDay = 2 Or intWeekDay = 3 Or intWeekDay = 4 Or intWeekDay = 5 Then
                                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = False
                                End If
                                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = (100 \ 2).ToString & "%"
                            End If
                        End If

                        ' Advances the weekday after each day column, wrapping Sunday to Monday.
                        If intWeekDay = 7 Then
                            intWeekDay = 0
                        End If
                        intWeekDay = intWeekDay + 1
                    End If
                Else
                    'Display Notes Here
                    If intCt = 0 Then 'column 0 displays the caption
                        Dim lblSpace As New Label
                        lblSpace.CssClass = "comp1"
                        lblSpace.Attributes("style") = "color:#007900"
                        lblSpace.Text = "Notes"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Align = "right"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).VAlign = "middle"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = "130"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).NoWrap = True
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = True
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Controls.Add(lblSpace)

                    Else
                        Dim strNotes As String
                        Dim RoNotes As New RosterNotes
                        ' Notes are stored per roster, weekday and week page.
                        RoNotes.RosterID = CInt(hdnRosterID.Value)
                        RoNotes.WeekdayID = intWeekDay
                        RoNotes.WeekNum = intPageNum

                        ' A day with no stored notes shows an empty box.
                        If RoNotes.GetRosterNotes() = True Then
                            strNotes = RoNotes.Notes
                        Else
                            strNotes = ""
                        End If
                        RoNotes = Nothing

                        Dim divTextBox As New HtmlGenericControl("div")
                        ' Client script finds the box by weekday: a double-click loads the notes,
                        ' and leaving the box saves them.
                        divTextBox.ID = "txtNotes" & intWeekDay.ToString
                        divTextBox.Attributes("class") = "smtext1"
                        divTextBox.Attributes("style") = "width:100%;height:20px;overflow-x:hidden;overflow-y:auto;"
                        divTextBox.Attributes("ondblclick") = "CmdGetNotes(" & intWeekDay.ToString & ");"
                        divTextBox.Attributes("onblur") = "SaveRosterNotes(" & intWeekDay.ToString & ");"
                        ' The Boolean is stored as the attribute text True.
                        divTextBox.Attributes("ContentEditable") = True
                        divTextBox.InnerText = strNotes
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Align = "center"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).VAlign = "middle"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).NoWrap = False
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = True
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = (100 \ 7).ToString & "%"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Controls.Add(divTextBox)

                        Dim intWeekViewCriteria As Integer
                        If IsNumeric(hdnViewType.Value) Then
                            intWeekViewCriteria = CInt(hdnViewType.Value)
                            If intWeekViewCriteria = 1 Then 'Weekdays
                                If intWeekDay = 6 Or intWeekDay = 7 Then
                                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = False
                                End If
                                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = (100 \ 5).ToString & "%"
                            ElseIf intWeekViewCriteria = 2 Then 'Weekends
                                If intWeekDay = 1 Or intWeekDay = 2 Or intWeekDay = 3 Or intWeekDay = 4 Or intWeekDay = 5 Then
                                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Visible = False
                                End If
                                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intCt).Width = (100 \ 2).ToString & "%"
                            End If
                        End If

                        If intWeekDay = 7 Then
                            intWeekDay = 0
                        End If
                        intWeekDay = intWeekDay + 1
                    End If
                End If
            Next
        Next

        ' Same shift query as CheckInitialData, so both iterate over the same rows.
        Dim arrRosterParams(1) As SqlClient.SqlParameter
        arrRosterParams(0) = New SqlClient.SqlParameter("@RosterID", CInt(hdnRosterID.Value))
        If IsNumeric(hdnViewType.Value) Then
            arrRosterParams(1) = New SqlClient.SqlParameter("@ViewType", CInt(hdnViewType.Value))
        Else
            arrRosterParams(1) = New SqlClient.SqlParameter("@ViewType", SqlDbType.BigInt)
        End If


        'Display the timings
        blnIsCoordinatorShift = False
        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_ShiftTimes_ByDayView", arrRosterParams)
        Dim intCount As Integer = ds.Tables(0).Rows.Count

        Dim intShiftRow, intColumn As Integer
        For intShiftRow = 0 To intCount - 1
            intWeekDay = Weekday(StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
            intLocationID = ds.Tables(0).Rows(intShiftRow)("fkLocationID")
            intShiftID = ds.Tables(0).Rows(intShiftRow)("fkShiftID")
            intMinStaff = ds.Tables(0).Rows(intShiftRow)("MinNoOfStaff")
            intMaxStaff = ds.Tables(0).Rows(intShiftRow)("MaxNoOfStaff")

            blnIsCoordinatorShift = CBool(ds.Tables(0).Rows(intShiftRow)("IsCoordinatorShift"))

            strStartTime = FormatDateTime(CDate(ds.Tables(0).Rows(intShiftRow)("StartTime")), Microsoft.VisualBasic.DateFormat.LongTime)
            strEndTime = FormatDateTime(CDate(ds.Tables(0).Rows(intShiftRow)("EndTime")), Microsoft.VisualBasic.DateFormat.LongTime)

            tblRoster.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)
            ' Column 0 is the shift label; columns 1 to intDayCount are days.
            For intColumn = 0 To intDayCount
                Dim strHoliday As String
                If intColumn = 0 Then 'column 0 displays the shift

                    Dim lblShift As New Label
                    lblShift.CssClass = "bold1"
                    ' Caption cell: the shift's time text in a span whose id carries the shift id,
                    ' followed by its minimum and maximum staff in brackets.
                    lblShift.Text = "<span id=" & """" & "lblShift" & intShiftID & """" & ">" & ds.Tables(0).Rows(intShiftRow)("ShiftTime") & "</span><br>(" & intMinStaff & ") (" & intMaxStaff & ")"
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(0).Align = "center"
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(0).VAlign = "top"
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(0).Width = "130"
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(0).NoWrap = True
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(0).Visible = True
                    tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(0).Controls.Add(lblShift)

                Else
                    ' Holiday lookup for this column's date, made once per shift and day.
                    strHoliday = IsPublicHoliday(objDateFormat.DisplayShortFormat(StartDate.AddDays(intColumn - 1)))

                    If strHoliday = "" Then
                        ' The shift runs on this weekday: a white cell whose nested staff table is
                        ' filled by GetStaffName.
                        If DayShiftExists(intShiftID, intWeekDay) Then
                            Dim tblStaffCell As New System.Web.UI.HtmlControls.HtmlTable
                            tblStaffCell.Width = "100%"
                            tblStaffCell.Height = "100%"
                            tblStaffCell.Border = "0"
                            tblStaffCell.CellSpacing = "0"
                            tblStaffCell.CellPadding = "2"
                            ' ID joins the shift id and the weekday.
                            tblStaffCell.ID = "tblStaffCell" & intShiftID & "_" & intWeekDay
                            ' The cell is added before GetStaffName runs because that method
                            ' recolours the last row's cell at RosterColumnID.
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Align = "center"
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).NoWrap = True
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Visible = True
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).BgColor = "#FFFFFF"
                            tblStaffCell = GetStaffName(intShiftID, intWeekDay, intMaxStaff, blnIsCoordinatorShift, tblStaffCell, intColumn, strStartTime, strEndTime)
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Controls.Add(tblStaffCell)
                        Else
                            ' Shift not run on this weekday: an empty #CCCCCC cell.
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Align = "center"
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).NoWrap = True
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Visible = True
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).BgColor = "#CCCCCC"
                        End If
                    Else
                        ' Holiday: a #DDDDDD cell in every shift's row.
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Align = "center"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).VAlign = "middle"
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Visible = True
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).BgColor = "#DDDDDD"

                        ' The holiday title appears only in the first shift's row.
                        If intShiftRow = 0 Then
                            Dim lblHoliday As New Label
                            lblHoliday.CssClass = "heading4"
                            lblHoliday.Text = strHoliday
                            lblHoliday.Attributes("style") = "color:#0D679B"
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Controls.Add(lblHoliday)
                        End If
                    End If

                    ' Same column hiding as the header rows, so the day cells line up with their
                    ' headings.
                    If IsNumeric(hdnViewType.Value) Then
                        If CInt(hdnViewType.Value) = 1 Then 'Weekdays
                            If intWeekDay = 6 Or intWeekDay = 7 Then
                                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Visible = False
                            End If
                        ElseIf CInt(hdnViewType.Value) = 2 Then 'Weekends
                            If intWeekDay = 1 Or intWeekDay = 2 Or intWeekDay = 3 Or intWeekDay = 4 Or intWeekDay = 5 Then
                                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(intColumn).Visible = False
                            End If
                        End If
                    End If

                    If intWeekDay = 7 Then
                        intWeekDay = 0
                    End If
                    intWeekDay = intWeekDay + 1
                End If

            Next
        Next

    End Function

    ''' <summary>
    ''' Fills StaffTable for one shift, weekday and week: a header row with a reassign, lock, MAX or
    ''' N/A marker, then one row per assigned member with name, hidden id field and, for admins
    ''' before the shift ends, a delete link. It returns the same table it was given.
    ''' </summary>
    Function GetStaffName(ByVal ShiftID As Integer, ByVal DayID As Integer, ByVal MaxStaffReq As Integer, ByVal CoordinatorShift As Boolean, ByVal StaffTable As System.Web.UI.HtmlControls.HtmlTable, ByVal RosterColumnID As Integer, ByVal StartTime As String, ByVal EndTime As String) As System.Web.UI.HtmlControls.HtmlTable

        Dim blnHasCoordinator As Boolean
        Dim dtCellEndDate As DateTime
        Dim dtCurrentDate As DateTime = Date.Now
        Dim dtCellStartDate As DateTime

        'Get Roster Start Date
        dtCellEndDate = objDateFormat.CorrectFormat(hdnSDate.Value)
        dtCellEndDate = dtCellEndDate.AddDays((intPageNum - 1) * 7)
        ' Cell end: page start plus RosterColumnID - 1 days, with the shift's end time appended;
        ' column 2 on page 1 is the roster start plus one day.
        dtCellEndDate = dtCellEndDate.AddDays(RosterColumnID - 1) & " " & EndTime

        'Get Start Date
        dtCellStartDate = objDateFormat.CorrectFormat(hdnSDate.Value)
        dtCellStartDate = dtCellStartDate.AddDays((intPageNum - 1) * 7)
        ' Cell start is built the same way from the shift's start time and is used only for the
        ' availability check.
        dtCellStartDate = dtCellStartDate.AddDays(RosterColumnID - 1) & " " & StartTime


        strSQL = "Select DISTINCT pkStaffID, EmployeeID, FirstName, LastName, IsCoordinator, AccessLevel, FTE, Casual, SlotNo From tbl_VERSRosterShift" & _
                " INNER JOIN tbl_VERSStaffMember ON tbl_VERSStaffMember.pkStaffID = tbl_VERSRosterShift.fkStaffID" & _
                " INNER JOIN tbl_VERSDayShift ON tbl_VERSDayShift.fkShiftID = tbl_VERSRosterShift.fkShiftID " & _
                " Where fkRosterID = " & CInt(hdnRosterID.Value) & _
                " And tbl_VERSRosterShift.fkShiftID = " & ShiftID & _
                " And tbl_VERSRosterShift.WeekDay = " & DayID & _
                " And WeekNum = " & intPageNum

        'If StaffID is in the specified the return a row
        If Not hdnRStaffID.Value = "" Then
            ' In the single-staff view only that member's rows are returned.
            If IsNumeric(hdnRStaffID.Value) Then
                strSQL = strSQL & " And pkStaffID = " & CInt(hdnRStaffID.Value)
            End If
        End If

        ' On coordinator shifts coordinators come first, then slot order.
        If CoordinatorShift = True Then
            strSQL = strSQL & " Order By IsCoordinator DESC, SlotNo ASC"
        Else
            strSQL = strSQL & " Order By SlotNo"
        End If

        Dim intSlotNo As Integer
        Dim hdnStaff As System.Web.UI.HtmlControls.HtmlInputHidden
        Dim trashimg As System.Web.UI.HtmlControls.HtmlImage
        Dim cellLink As System.Web.UI.WebControls.HyperLink
        Dim userimg As System.Web.UI.HtmlControls.HtmlImage
        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        Dim intCount As Integer = ds.Tables(0).Rows.Count
        Dim intRows As Integer
        Dim strFullName As String
        If intCount > 0 Then
            'Loop Through A DataSet That Holds Staff & Add Rows to the Table
            For intRows = 0 To intCount - 1
                ' Name layout follows the ShowFullName and NameOrder settings read at class level.
                If blnShowFullName Then
                    If intNameOrder = 1 Then
                        strFullName = CStr(ds.Tables(0).Rows(intRows)("FirstName")) & " " & CStr(ds.Tables(0).Rows(intRows)("LastName"))
                    Else
                        strFullName = CStr(ds.Tables(0).Rows(intRows)("LastName")) & ", " & CStr(ds.Tables(0).Rows(intRows)("FirstName"))
                    End If
                Else
                    strFullName = CStr(ds.Tables(0).Rows(intRows)("FirstName")) & " " & Left(CStr(ds.Tables(0).Rows(intRows)("LastName")), 1)
                End If
                If blnShowEmployeeID Then
                    If Not IsDBNull(ds.Tables(0).Rows(intRows)("EmployeeID")) Then
                        strFullName = strFullName & " (" & CStr(ds.Tables(0).Rows(intRows)("EmployeeID")) & ")"
                    End If
                End If

                ' Slot number, staff id, shift and weekday together form the element IDs below.
                intSlotNo = CInt(ds.Tables(0).Rows(intRows)("SlotNo"))
                'Set a hidden staff field
                hdnStaff = New System.Web.UI.HtmlControls.HtmlInputHidden
                hdnStaff.Value = ds.Tables(0).Rows(intRows)("pkStaffID")
                ' Joins staff, shift, weekday and slot with underscores: staff 5, shift 2, weekday
                ' 3, slot 1 gives hdnStaffID5_2_3_1.
                hdnStaff.ID = "hdnStaffID" & hdnStaff.Value & "_" & ShiftID & "_" & DayID & "_" & intSlotNo

                'Create a Label
                Dim lblStaff As New Label
                lblStaff.CssClass = "style1"
                lblStaff.Text = strFullName
                ' Only the first coordinator on a coordinator shift gets the comp1 style: once
                ' blnHasCoordinator is True the check is skipped for later rows.
                If blnHasCoordinator = False And CoordinatorShift = True Then
                    If Not IsDBNull(ds.Tables(0).Rows(intRows)("IsCoordinator")) Then
                        blnHasCoordinator = CBool(ds.Tables(0).Rows(intRows)("IsCoordinator"))
                        If blnHasCoordinator = True Then
                            lblStaff.CssClass = "comp1"
                        End If
                    Else
                        blnHasCoordinator = False
                    End If
                End If
                'Check whether a staff member is part time, if so, display it in blue.
                If Not IsDBNull(ds.Tables(0).Rows(intRows)("FTE")) Then
                    If ds.Tables(0).Rows(intRows)("FTE") < 1 Then
                        lblStaff.Text = "<font color=" & """" & "#2557AD" & """" & ">" & strFullName & "</font>"
                    End If
                End If
                'Check for Casuals
                If Not IsDBNull(ds.Tables(0).Rows(intRows)("Casual")) Then
                    If CBool(ds.Tables(0).Rows(intRows)("Casual")) Then
                        lblStaff.Text = "<cite>" & strFullName & "</cite>"
                    End If
                End If
                'Check for Management Position
                If Not IsDBNull(ds.Tables(0).Rows(intRows)("AccessLevel")) Then
                    ' Access level 4 or more counts as management.
                    If ds.Tables(0).Rows(intRows)("AccessLevel") >= 4 Then
                        lblStaff.Text = "<strong>" & strFullName & "</strong>"
                    End If
                End If

                ' Adding a header Row containing no data
                If intRows = 0 Then
                    StaffTable.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)

                    StaffTable.Rows(StaffTable.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                    StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Align = "left"
                    StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).VAlign = "top"
                    StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).ColSpan = "2"

                    'Add the Lock or Plus button (for reassigning staff)

                    If DateDiff("n", dtCellEndDate, dtCurrentDate) <= 0 Then
                        ' Reassign appears only while the shift has room, for admins, and outside
                        ' the single-staff view.
                        If intCount < MaxStaffReq Then
                            If blnAdmin = True Then
                                If hdnRStaffID.Value = "" Then
                                    userimg = New System.Web.UI.HtmlControls.HtmlImage
                                    userimg.Align = "absmiddle"
                                    userimg.Attributes("hspace") = "0"
                                    userimg.Attributes("vspace") = "0"
                                    userimg.Border = "0"
                                    userimg.Src = "images/reassign1.gif"
                                    userimg.Attributes("style") = "cursor:hand"

                                    cellLink = New System.Web.UI.WebControls.HyperLink
                                    ' The client call receives the shift id, the weekday and the
                                    ' maximum staff.
                                    cellLink.NavigateUrl = "javascript:CmdOpenContactList(" & ShiftID & ", " & DayID & ", " & MaxStaffReq & ");"
                                    cellLink.Controls.Add(userimg)
                                    StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(cellLink)
                                    StaffTable.Attributes("onclick") = "CmdRecordClick(this);"
                                End If
                            End If
                        End If
                    Else
                        ' Finished shift: a lock icon and a lighter background on the roster cell.
                        userimg = New System.Web.UI.HtmlControls.HtmlImage
                        userimg.Align = "absmiddle"
                        userimg.Attributes("hspace") = "0"
                        userimg.Attributes("vspace") = "0"
                        userimg.Border = "0"
                        userimg.Src = "images/lock1.gif"
                        StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(userimg)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(RosterColumnID).BgColor = "#EEEEEE"
                    End If
                End If

                'Add a header row for the labels / errors
                StaffTable.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)

                ' For the Name Label
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Align = "left"
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).VAlign = "top"
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Width = "100%"
                ' The last staff row stretches to fill the remaining height.
                If intRows = ds.Tables(0).Rows.Count - 1 Then
                    StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Height = "100%"
                End If
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(lblStaff)
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(hdnStaff)

                ' For the Trash Icon
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(1).Align = "right"
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(1).VAlign = "top"
                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(1).Width = "25"

                ' Delete links are shown only to admins and only before the shift ends.
                If DateDiff("n", dtCellEndDate, dtCurrentDate) <= 0 Then
                    If blnAdmin = True Then
                        ' Create Image Link
                        trashimg = New System.Web.UI.HtmlControls.HtmlImage
                        trashimg.ID = "imgTrash" & hdnStaff.Value & "_" & ShiftID & "_" & DayID & "_" & intSlotNo
                        trashimg.Align = "absmiddle"
                        trashimg.Src = "images/trash1.gif"
                        trashimg.Attributes("hspace") = "3"
                        trashimg.Attributes("vspace") = "0"
                        trashimg.Border = "0"
                        trashimg.Attributes("style") = "cursor:hand"

                        cellLink = New System.Web.UI.WebControls.HyperLink
                        ' The client delete receives staff, shift, weekday and slot, the same key
                        ' used in the element IDs.
                        cellLink.NavigateUrl = "javascript:CmdDeleteStaffShift(" & hdnStaff.Value & ", " & ShiftID & ", " & DayID & ", " & intSlotNo & ");"
                        cellLink.Controls.Add(trashimg)
                        StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(1).Controls.Add(cellLink)
                    End If
                End If
            Next
        Else
            ' No rows: either nobody is assigned, or in the single-staff view that member is not
            ' on this shift.
            StaffTable.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)

            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Align = "left"
            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).VAlign = "top"
            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).ColSpan = "2"

            'Add the Lock or Plus button (for reassigning staff)
            If DateDiff("n", dtCellEndDate, dtCurrentDate) <= 0 Then
                ' Before the shift ends, non-admins get an empty header cell.
                If blnAdmin = True Then
                    ' Counts every assigned member regardless of the staff filter, so in the
                    ' single-staff view a shift already filled by others still shows MAX.
                    If CountStaffOnShift(ShiftID, DayID) >= MaxStaffReq Then
                        userimg = New System.Web.UI.HtmlControls.HtmlImage
                        userimg.Align = "absmiddle"
                        userimg.Attributes("hspace") = "3"
                        userimg.Attributes("vspace") = "0"
                        userimg.Border = "0"
                        userimg.Src = "images/lock1.gif"

                        Dim lblMax As New Label
                        lblMax.CssClass = "bold1"
                        lblMax.Attributes("style") = "color:#FF0000"
                        lblMax.Text = "MAX"

                        StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(userimg)
                        StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(lblMax)
                        tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(RosterColumnID).BgColor = "#EEEEEE"
                    ElseIf IsNumeric(hdnRStaffID.Value) Then
                        If StaffAvailability(dtCellStartDate, dtCellEndDate) Then
                            userimg = New System.Web.UI.HtmlControls.HtmlImage
                            userimg.Align = "absmiddle"
                            userimg.Attributes("hspace") = "0"
                            userimg.Attributes("vspace") = "0"
                            userimg.Border = "0"
                            userimg.Src = "images/reassign1.gif"
                            userimg.Attributes("style") = "cursor:hand"

                            cellLink = New System.Web.UI.WebControls.HyperLink
                            cellLink.NavigateUrl = "javascript:CmdOpenContactList(" & ShiftID & ", " & DayID & ", " & MaxStaffReq & ");"
                            cellLink.Controls.Add(userimg)
                            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(cellLink)
                            StaffTable.Attributes("onclick") = "CmdRecordClick(this);"

                        Else
                            userimg = New System.Web.UI.HtmlControls.HtmlImage
                            userimg.Align = "absmiddle"
                            userimg.Attributes("hspace") = "3"
                            userimg.Attributes("vspace") = "0"
                            userimg.Border = "0"
                            userimg.Src = "images/smexcl1.gif"

                            Dim lblStaffNotAvail As New Label
                            lblStaffNotAvail.CssClass = "bold1"
                            lblStaffNotAvail.Attributes("style") = "color:#FF0000"
                            lblStaffNotAvail.Text = "N/A"

                            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(userimg)
                            StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(lblStaffNotAvail)
                            tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(RosterColumnID).BgColor = "#EEEEEE"
                        End If

                    Else
                        ' Normal view with room on the shift: the reassign link.
                        userimg = New System.Web.UI.HtmlControls.HtmlImage
                        userimg.Align = "absmiddle"
                        userimg.Attributes("hspace") = "0"
                        userimg.Attributes("vspace") = "0"
                        userimg.Border = "0"
                        userimg.Src = "images/reassign1.gif"
                        userimg.Attributes("style") = "cursor:hand"

                        cellLink = New System.Web.UI.WebControls.HyperLink
                        cellLink.NavigateUrl = "javascript:CmdOpenContactList(" & ShiftID & ", " & DayID & ", " & MaxStaffReq & ");"
                        cellLink.Controls.Add(userimg)
                        StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(cellLink)
                        StaffTable.Attributes("onclick") = "CmdRecordClick(this);"
                    End If


                End If
            Else
                ' Shift finished: lock icon only.
                userimg = New System.Web.UI.HtmlControls.HtmlImage
                userimg.Align = "absmiddle"
                userimg.Attributes("hspace") = "0"
                userimg.Attributes("vspace") = "0"
                userimg.Border = "0"
                userimg.Src = "images/lock1.gif"

                StaffTable.Rows(StaffTable.Rows.Count - 1).Cells(0).Controls.Add(userimg)
                tblRoster.Rows(tblRoster.Rows.Count - 1).Cells(RosterColumnID).BgColor = "#EEEEEE"
            End If
        End If

        ds = Nothing
        Return StaffTable
    End Function

    ''' <summary>
    ''' Counts rows of the same assignment query GetStaffName uses for the current week page,
    ''' without the single-staff filter; it overwrites the shared strSQL.
    ''' </summary>
    Public Function CountStaffOnShift(ByVal ShiftID As Integer, ByVal DayID As Integer) As Integer
        strSQL = "Select DISTINCT pkStaffID, EmployeeID, FirstName, LastName, IsCoordinator, AccessLevel, FTE, Casual, SlotNo From tbl_VERSRosterShift" & _
                " INNER JOIN tbl_VERSStaffMember ON tbl_VERSStaffMember.pkStaffID = tbl_VERSRosterShift.fkStaffID" & _
                " INNER JOIN tbl_VERSDayShift ON tbl_VERSDayShift.fkShiftID = tbl_VERSRosterShift.fkShiftID " & _
                " Where fkRosterID = " & CInt(hdnRosterID.Value) & _
                " And tbl_VERSRosterShift.fkShiftID = " & ShiftID & _
                " And tbl_VERSRosterShift.WeekDay = " & DayID & _
                " And WeekNum = " & intPageNum

        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        Return ds.Tables(0).Rows.Count
    End Function

    ''' <summary>
    ''' True when tbl_VERSDayShift has any row for the shift on the weekday (Monday = 1 .. Sunday =
    ''' 7); callers use it to decide whether a day cell gets staff or is greyed out.
    ''' </summary>
    Public Function DayShiftExists(ByVal ShiftID As Integer, ByVal DayID As Integer) As Boolean
        Dim blnRecordExists As Boolean = False
        Dim strSQL As String
        strSQL = "Select fkShiftID From tbl_VERSDayShift " & _
                "Where fkShiftID = " & ShiftID & " " & _
                "And WeekDay = " & DayID

        Dim dr As SqlClient.SqlDataReader
        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If dr.Read Then
            blnRecordExists = True
        End If
        dr.Close()
        dr = Nothing
        Return blnRecordExists
    End Function

    ''' <summary>
    ''' Loads every location into objLocationDataSet and stores the row count in intLocationCount.
    ''' </summary>
    Public Function Count_Location()

        strSQL = "Select * From tbl_VERSLocation"
        objLocationDataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        intLocationCount = objLocationDataSet.Tables(0).Rows.Count

    End Function

    ''' <summary>
    ''' Needs a numeric hdnRStaffID, which the caller checks first. Any row from the query means the
    ''' member is not available, and no row leaves the result True.
    ''' </summary>
    Public Function StaffAvailability(ByVal StartDateTime As String, ByVal EndDateTime As String) As Boolean

        Dim blnAvailable As Boolean = True
        Dim dr As SqlClient.SqlDataReader
        Dim dfDateFormat As New DateFormat
        dfDateFormat.Region = intRegion

        ' A row comes back for an unavailability period of this member in which either end of the
        ' window lies inside the period, or either end of the period lies inside the window. AND
        ' binds tighter than OR in SQL, so the last clause is a separate alternative: this member,
        ' while udf_StaffIsWorking reports them working in the window.
        strSQL = "SELECT * FROM tbl_VERSStaffMember " & _
                 "WHERE (pkStaffID IN " & _
                 "(SELECT fkstaffid " & _
                 "FROM tbl_VERSStaffMemberAvailability " & _
                 "WHERE " & _
                 "(((dbo.udf_DateBetween('" & dfDateFormat.CorrectFormat(StartDateTime) & "', UnavailableStart, UnavailableEnd) = 1) " & _
                 "AND (dbo.udf_DateBetween('" & dfDateFormat.CorrectFormat(EndDateTime) & "', UnavailableStart, UnavailableEnd) = 1)) " & _
                 "OR ((dbo.udf_DateBetween('" & dfDateFormat.CorrectFormat(StartDateTime) & "', UnavailableStart, UnavailableEnd) = 1) " & _
                 "OR (dbo.udf_DateBetween('" & dfDateFormat.CorrectFormat(EndDateTime) & "', UnavailableStart, UnavailableEnd) = 1)) " & _
                 "OR  ((dbo.udf_DateBetween(UnavailableStart, '" & dfDateFormat.CorrectFormat(StartDateTime) & "', '" & dfDateFormat.CorrectFormat(EndDateTime) & "') = 1) " & _
                 "AND (dbo.udf_DateBetween(UnavailableEnd, '" & dfDateFormat.CorrectFormat(StartDateTime) & "', '" & dfDateFormat.CorrectFormat(EndDateTime) & "') = 1)) " & _
                 "OR  ((dbo.udf_DateBetween(UnavailableStart, '" & dfDateFormat.CorrectFormat(StartDateTime) & "', '" & dfDateFormat.CorrectFormat(EndDateTime) & "') = 1) " & _
                 "OR (dbo.udf_DateBetween(UnavailableEnd, '" & dfDateFormat.CorrectFormat(StartDateTime) & "', '" & dfDateFormat.CorrectFormat(EndDateTime) & "') = 1))) " & _
                 "AND (fkStaffID = " & CInt(hdnRStaffID.Value) & "))) " & _
                "OR (pkStaffID = " & CInt(hdnRStaffID.Value) & ") AND (dbo.udf_StaffIsWorking(" & CInt(hdnRStaffID.Value) & ", '" & dfDateFormat.CorrectFormat(StartDateTime) & "', '" & dfDateFormat.CorrectFormat(EndDateTime) & "') = 1)"

        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If dr.Read Then
            blnAvailable = False
        End If
        dr.Close()
        dr = Nothing

        Return blnAvailable

    End Function

End Class
