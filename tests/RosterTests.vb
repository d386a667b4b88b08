Imports System.Text.RegularExpressions

''' <summary>Rosters: SystemRosters, ManageRoster, Roster, rosterfunctions.asmx, wsRosterValidation.asmx
''' and the roster-slot methods of wsStaffMember.asmx. Rosters start on Monday 03/04/2030.</summary>
Public Class RosterTests

    ''' <summary>
    ''' Creates the location straight in the database, named "Roster " plus a tag, and returns the
    ''' id that NewID gives back.
    ''' </summary>
    Private Shared Function NewLocation() As Integer
        Return NewID("INSERT INTO tbl_VERSLocation (LocationName) VALUES (@p0)", "Roster " & Tag())
    End Function

    ''' <summary>A current shift on 1900-01-01 times ("09:00"), days 1 = Monday .. 7 = Sunday.</summary>
    Private Shared Function NewShift(ByVal intLocationID As Integer, ByVal strStart As String, ByVal strEnd As String, ByVal intMin As Integer, ByVal intMax As Integer, ByVal ParamArray arrDays() As Integer) As Integer
        ' The times are stored on the fixed date 1900-01-01, so "09:00" becomes "1900-01-01
        ' 09:00". The shift is current, is not a coordinator shift, and has the given minimum and
        ' maximum staff.
        Dim intShiftID As Integer = NewID("INSERT INTO tbl_VERSLocationShift (fkLocationID, IsCoordinatorShift, IsCurrent, StartTime, EndTime, MinNoOfStaff, MaxNoOfStaff) VALUES (@p0, 0, 1, @p1, @p2, @p3, @p4)",
            intLocationID, "1900-01-01 " & strStart, "1900-01-01 " & strEnd, intMin, intMax)
        ' One tbl_VERSDayShift row is inserted per day, so days 6 and 7 give two rows.
        For Each intDay As Integer In arrDays
            Database.Scalar("INSERT INTO tbl_VERSDayShift (fkShiftID, WeekDay) VALUES (@p0, @p1)", intShiftID, intDay)
        Next
        Return intShiftID
    End Function

    ''' <summary>
    ''' Staff are created with first name Roster, access level 0 and FTE 1 unless given, and are
    ''' linked to the location as their default one.
    ''' </summary>
    Private Shared Function NewStaff(ByVal intLocationID As Integer, ByVal strLastName As String, Optional ByVal intAccessLevel As Integer = 0, Optional ByVal dblFTE As Double = 1) As Integer
        Dim intStaffID As Integer = NewID("INSERT INTO tbl_VERSStaffMember (FirstName, LastName, AccessLevel, FTE) VALUES ('Roster', @p0, @p1, @p2)", strLastName, intAccessLevel, dblFTE)
        Database.Scalar("INSERT INTO tbl_VERSLocationStaff (fkStaffID, fkLocationID, IsDefault) VALUES (@p0, @p1, 1)", intStaffID, intLocationID)
        Return intStaffID
    End Function

    ''' <summary>Saves a roster through ManageRoster.aspx (no id: a new one) and returns its id.</summary>
    Private Shared Function SaveRoster(ByVal objBrowser As Browser, ByVal intLocationID As Integer, ByVal strName As String, ByVal strStart As String, ByVal strEnd As String, Optional ByVal intRosterID As Integer = 0) As Integer
        ' Without an id the page opens empty and saves a new roster; with one it loads that roster
        ' for editing.
        objBrowser.Get("ManageRoster.aspx" & If(intRosterID > 0, "?RosterID=" & intRosterID, ""))
        objBrowser.Post(New Dictionary(Of String, String) From {{"selLocation", intLocationID.ToString()}, {"txtRosterName", strName}, {"txtStartDate", strStart}, {"txtEndDate", strEnd}})
        ' The id is looked up by name, taking the highest match. ISNULL gives 0 when no roster of
        ' that name was saved, which is how a refused save shows, so each call needs a distinct
        ' roster name.
        Return CInt(Database.Scalar("SELECT ISNULL(MAX(pkRosterID), 0) FROM tbl_VERSRoster WHERE RosterName = @p0", strName))
    End Function

    ''' <summary>Calls a web method over HTTP GET as the page script does and returns its answer.</summary>
    Private Shared Function Service(ByVal objBrowser As Browser, ByVal strMethod As String, ByVal ParamArray arrPairs() As Object) As String
        ' Arguments come as name, value pairs, so ("RosterID", 5, "WeekNum", 1) becomes
        ' "?RosterID=5&WeekNum=1". Only the values are escaped, and an odd number of arguments
        ' throws on arrPairs(i + 1).
        Dim strQuery As String = ""
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            ' EscapeDataString turns "03/04/2030 09:00 AM" into "03%2F04%2F2030%2009%3A00%20AM".
            strQuery &= If(i = 0, "?", "&") & CStr(arrPairs(i)) & "=" & Uri.EscapeDataString(CStr(arrPairs(i + 1)))
        Next
        Return objBrowser.Get(strMethod & strQuery)
    End Function

    Private Shared Function AddStaff(ByVal objBrowser As Browser, ByVal intRosterID As Integer, ByVal intStaffID As Integer, ByVal intShiftID As Integer, ByVal intWeekNum As Integer, ByVal intDay As Integer) As String
        ' Always asks for slot 1. The true or false in the answer says whether the staff member
        ' was placed.
        Return Service(objBrowser, "wsStaffMember.asmx/AddStaffToRosterShift", "RosterID", intRosterID, "StaffID", intStaffID, "ShiftID", intShiftID, "WeekNum", intWeekNum, "WeekDayID", intDay, "SlotNo", 1)
    End Function

    ''' <summary>Posts the roster page as its pager and radio buttons do; Auto Create posts strRefresh empty.</summary>
    Private Shared Function Week(ByVal objBrowser As Browser, ByVal intDir As Integer, Optional ByVal strViewType As String = "", Optional ByVal strRefresh As String = "1") As String
        ' The current week number is read from txtPageNum of the last page, and hdnDir -1, 0 or 1
        ' moves a week back, stays, or moves on. hdnViewType "" sets no day filter, while the
        ' tests use "1" for the five weekdays and "2" for the weekend.
        Return objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDir", intDir.ToString()}, {"txtPageNum", Regex.Match(objBrowser.Html, "id=""txtPageNum""[^>]*value=""(\d+)""").Groups(1).Value},
            {"hdnViewType", strViewType}, {"hdnRefresh", strRefresh}})
    End Function

    ''' <summary>The names listed in one cell of the week (shift, weekday).</summary>
    Private Shared Function Cell(ByVal strHtml As String, ByVal intShiftID As Integer, ByVal intDay As Integer) As String
        ' Cell ids are tblStaffCell<shift>_<day>, so shift 42 on Monday is tblStaffCell42_1, and
        ' the closing quote keeps shift 4 from matching shift 42. The lazy .*? with Singleline
        ' crosses lines up to the first </table> after the id.
        Return Regex.Match(strHtml, "id=""tblStaffCell" & intShiftID & "_" & intDay & """.*?</table>", RegexOptions.Singleline).Value
    End Function

    ''' <summary>One shift's row of the week, up to the next shift's row or the end of the table.</summary>
    Private Shared Function Row(ByVal strHtml As String, ByVal intShiftID As Integer) As String
        ' The lookahead ends the row before the next lblShift id or the validation div without
        ' taking them in, so a row never includes the next shift's text.
        Return Regex.Match(strHtml, "id=""lblShift" & intShiftID & """.*?(?=id=""lblShift|<div id=""divValidation"")", RegexOptions.Singleline).Value
    End Function

    Private Shared Function Slots(ByVal intRosterID As Integer, ByVal intShiftID As Integer, ByVal intDay As Integer) As Integer
        ' Counts filled slots in week 1 only.
        Return CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSRosterShift WHERE fkRosterID = @p0 AND fkShiftID = @p1 AND WeekNum = 1 AND WeekDay = @p2", intRosterID, intShiftID, intDay))
    End Function

    <Fact>
    Public Sub ListIsPagedSortedFilteredByLocationAndArchived()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation(), strTag As String = Tag()
        ' Names run from tag01 to tag11, so a descending name sort puts tag11 first and tag01
        ' last.
        For i As Integer = 1 To 11
            NewID("INSERT INTO tbl_VERSRoster (fkLocationID, RosterName, StartDate, EndDate) VALUES (@p0, @p1, '2030-03-04', '2030-03-10')", intLocationID, strTag & i.ToString("00"))
        Next
        objBrowser.Get("SystemRosters.aspx")
        ' This filters to one location on page 1 with sort -3. The 11 rows span 2 pages, tag11
        ' comes before tag10, and tag01 is left for page 2.
        Dim strHtml As String = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnLocationID", intLocationID.ToString()}, {"txtPageNum", "1"}, {"hdnMaxPages", "1"}, {"hdnSortBy", "-3"}})
        Assert.Contains("<option selected=""selected"" value=""" & intLocationID & """>", strHtml)
        Assert.Contains(">2</span>", Regex.Match(strHtml, "id=""lblNumPages"">\d+</span>").Value)
        Assert.True(strHtml.IndexOf(strTag & "11") < strHtml.IndexOf(strTag & "10"))
        Assert.DoesNotContain(strTag & "01", strHtml)
        Dim intFirstID As Integer = CInt(Database.Scalar("SELECT pkRosterID FROM tbl_VERSRoster WHERE RosterName = @p0", strTag & "01"))
        ' hdnDir 1 from page 1 shows page 2, where tag01 has view and edit links carrying its id.
        strHtml = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDir", "1"}, {"txtPageNum", "1"}})
        Assert.Contains(strTag & "01", strHtml)
        Assert.Contains("CmdViewRoster(&#39;" & intFirstID & "&#39;)", strHtml)
        Assert.Contains("CmdEditRoster(&#39;" & intFirstID & "&#39;)", strHtml)

        ' The tempered (?:(?!</tr>).)*? cannot run past the end of a row, so the captured checkbox
        ' name is the one in tag01's own row.
        Dim strCheckBox As String = Regex.Match(strHtml, "CmdViewRoster\(&#39;" & intFirstID & "&#39;\);""(?:(?!</tr>).)*?name=""([^""]+\$chkArchive)""", RegexOptions.Singleline).Groups(1).Value
        ' Posting that box ticked archives the roster and marks its row; posting page 2 again with
        ' no box ticked unarchives it.
        strHtml = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnArchive", "1"}, {strCheckBox, "on"}, {"txtPageNum", "2"}})
        Assert.True(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSRoster WHERE pkRosterID = @p0", intFirstID)))
        Assert.Contains("background-color:#007962", strHtml)
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnArchive", "1"}, {"txtPageNum", "2"}})
        Assert.False(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSRoster WHERE pkRosterID = @p0", intFirstID)))
        ' "x" as the page number goes back to page 1, where tag11 is listed.
        Assert.Contains(strTag & "11", objBrowser.Post(New Dictionary(Of String, String) From {{"txtPageNum", "x"}}))
    End Sub

    <Fact>
    Public Sub AnotherUsersPostBackLeavesTheArchiveFlagsAlone()
        Dim strName As String = "Roster" & Tag()
        ' A separate account with UserType 3 is created and logs on in its own session.
        Database.Scalar("INSERT INTO tbl_VERSUsers (Username, Password, UserType, FirstName, LastName, LogonStatus) VALUES (@p0, 'pw', 3, 'R', 'U', 1)", strName)
        Dim intLocationID As Integer = NewLocation()
        Dim intRosterID As Integer = NewID("INSERT INTO tbl_VERSRoster (fkLocationID, RosterName, StartDate, EndDate) VALUES (@p0, @p1, '2030-03-04', '2030-03-10')", intLocationID, strName)
        Dim objBrowser As New Browser()
        objBrowser.LogOn(strName, "pw")
        objBrowser.Get("SystemRosters.aspx")
        Assert.Contains(strName, objBrowser.Post(New Dictionary(Of String, String) From {{"hdnLocationID", intLocationID.ToString()}, {"txtPageNum", "1"}, {"hdnMaxPages", "1"}}))
        ' An administrator archives the roster meanwhile.
        Database.Scalar("UPDATE tbl_VERSRoster SET Archive = 1 WHERE pkRosterID = @p0", intRosterID)
        ' This user posts the archive command with no box ticked, and the flag set meanwhile must
        ' stay on.
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnArchive", "1"}})
        Assert.True(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSRoster WHERE pkRosterID = @p0", intRosterID)))
    End Sub

    <Fact>
    Public Sub LocationFilterNamesEveryLocationAndOffersArchivedOnesToAnAdministrator()
        Dim strName As String = "Roster " & Tag()
        ' An archived location with an empty DisplayName still appears in the filter, under its
        ' LocationName, for the administrator.
        Dim intLocationID As Integer = NewID("INSERT INTO tbl_VERSLocation (LocationName, DisplayName, Archive) VALUES (@p0, '', 1)", strName)
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Assert.Contains("<option value=""" & intLocationID & """>" & strName & "</option>", objBrowser.Get("SystemRosters.aspx"))
    End Sub

    <Fact>
    Public Sub RosterIsCreatedFromTheSuggestedStartAndEdited()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation(), strName As String = "Roster " & Tag()
        ' With no roster for the location, the answer holds a NotFound element.
        Assert.Contains("<NotFound", Service(objBrowser, "wsRosterValidation.asmx/GetRosterDetails", "RosterID", 0, "LocationID", intLocationID))
        ' Saving from ManageRoster.aspx returns to SystemRosters.aspx.
        Dim intRosterID As Integer = SaveRoster(objBrowser, intLocationID, strName, "03/04/2030", "03/17/2030")
        Assert.EndsWith("/SystemRosters.aspx", objBrowser.Url.AbsolutePath)
        SaveRoster(objBrowser, intLocationID, strName & " & next", "03/18/2030", "03/31/2030")
        Dim strDetails As String = Service(objBrowser, "wsRosterValidation.asmx/GetRosterDetails", "RosterID", 0, "LocationID", intLocationID)
        ' Each roster's NewEndDate is its end date plus one day: 03/17/2030 gives 03/18/2030 and
        ' 03/31/2030 gives 04/01/2030.
        Assert.Contains("<NewEndDate>03/18/2030</NewEndDate>", strDetails)
        ' The "&" in the name comes back escaped.
        Assert.Contains("<RosterName>" & strName & " &amp; next</RosterName>", strDetails)
        Assert.Contains("<NewEndDate>04/01/2030</NewEndDate>", strDetails)

        Assert.Contains("value=""03/17/2030""", objBrowser.Get("ManageRoster.aspx?RosterID=" & intRosterID))
        ' Saving with the id changes the name and dates of the same row instead of adding one.
        SaveRoster(objBrowser, intLocationID, strName & " edited", "03/05/2030", "03/16/2030", intRosterID)
        Assert.Equal(intRosterID, CInt(Database.Scalar("SELECT pkRosterID FROM tbl_VERSRoster WHERE RosterName = @p0 AND EndDate = '2030-03-16'", strName & " edited")))
        ' A start after the end is refused. No roster gets the name, so SaveRoster returns 0, and
        ' the page shows the date message.
        Assert.Equal(0, SaveRoster(objBrowser, intLocationID, strName & " bad", "03/10/2030", "03/09/2030"))
        Assert.Contains("Enter a start date", objBrowser.Html)
    End Sub

    <Fact>
    Public Sub WeekShowsTheShiftsDaysHolidaysAndPastShiftsAndPagesThroughWeeks()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation()
        ' Monday to Friday, 9 to 5, with at most 2 staff.
        Dim intShiftID As Integer = NewShift(intLocationID, "09:00", "17:00", 0, 2, 1, 2, 3, 4, 5)
        ' A one-day non-working event on Wednesday 03/06/2030, published to this location through
        ' tbl_EventPublish.
        Dim intEventID As Integer = NewID("INSERT INTO tbl_EventCalendar (EventTitle, EventStartDate, EventEndDate, EventPublish, NonWorkingEvent) VALUES ('Roster Holiday', '2030-03-06', '2030-03-06 23:59', 1, 1)")
        Database.Scalar("INSERT INTO tbl_EventPublish (EventID, ItemID) VALUES (@p0, @p1)", intEventID, intLocationID)
        ' 03/04 to 03/14 is 11 days, so the roster has 2 weeks: 7 days, then 4.
        Dim intRosterID As Integer = SaveRoster(objBrowser, intLocationID, "Roster " & Tag(), "03/04/2030", "03/14/2030")

        Dim strHtml As String = objBrowser.Get("Roster.aspx?RosterID=" & intRosterID)
        Assert.Contains("id=""lblNumPages"">2<", strHtml)
        Assert.Contains("Monday<br><span id=""lblDate1"" class=""style1"">03/04/2030", strHtml)
        Assert.Contains("Sunday<br><span id=""lblDate7"" class=""style1"">03/10/2030", strHtml)
        Dim strRow As String = Row(strHtml, intShiftID)
        ' There are two grey cells, as many as the days the shift does not run; the Wednesday cell
        ' shows the holiday instead.
        Assert.Equal(2, Regex.Matches(strRow, "bgcolor=""#CCCCCC""").Count)
        Assert.Matches("bgcolor=""#DDDDDD""><span class=""heading4""[^>]*>Roster Holiday", strRow)
        ' Monday's cell offers the link that opens the contact list for this shift.
        Assert.Contains("CmdOpenContactList(" & intShiftID & ", 1, 2)", strRow)
        Database.Scalar("DELETE FROM tbl_EventCalendar WHERE EventID = @p0", intEventID)

        ' Moving on shows week 2, which ends on Thursday 03/14 with no Friday column.
        strHtml = Week(objBrowser, 1)
        Assert.Contains("id=""lblPageNum"">2<", strHtml)
        Assert.Contains("Thursday<br><span id=""lblDate4"" class=""style1"">03/14/2030", strHtml)
        Assert.DoesNotContain("Friday", strHtml)
        ' A page number of "x" goes back to week 1.
        Assert.Contains("id=""lblPageNum"">1<", objBrowser.Post(New Dictionary(Of String, String) From {{"txtPageNum", "x"}, {"hdnRefresh", "1"}}))

        ' For a roster in 2020, each of the shift's five day cells is locked and none has an add
        ' link.
        Dim intPastID As Integer = SaveRoster(objBrowser, intLocationID, "Roster " & Tag(), "03/02/2020", "03/08/2020")
        strRow = Row(objBrowser.Get("Roster.aspx?RosterID=" & intPastID), intShiftID)
        Assert.Equal(5, Regex.Matches(strRow, "bgcolor=""#EEEEEE"".*?images/lock1.gif", RegexOptions.Singleline).Count)
        Assert.DoesNotContain("CmdOpenContactList", strRow)
    End Sub

    <Fact>
    Public Sub DayFilterOfWeekendsShowsOnlySaturdayAndSunday()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation()
        ' One shift runs on weekdays (1 to 5) and the other on the weekend (6, 7).
        Dim intWeekdayShift As Integer = NewShift(intLocationID, "09:00", "17:00", 0, 2, 1, 2, 3, 4, 5)
        Dim intWeekendShift As Integer = NewShift(intLocationID, "10:00", "14:00", 0, 2, 6, 7)
        objBrowser.Get("Roster.aspx?RosterID=" & SaveRoster(objBrowser, intLocationID, "Roster " & Tag(), "03/04/2030", "03/10/2030"))
        ' View "2" lists only the Saturday and Sunday headers, in that order, and only the weekend
        ' shift's row.
        Dim strHtml As String = Week(objBrowser, 0, "2")
        Assert.Equal({"Saturday", "Sunday"}, Regex.Matches(strHtml, "([A-Za-z]+day)<br><span id=""lblDate").Select(Function(m) m.Groups(1).Value))
        Assert.Contains("id=""lblShift" & intWeekendShift & """", strHtml)
        Assert.DoesNotContain("lblShift" & intWeekdayShift, strHtml)
        ' View "1" has five day headers and no Saturday.
        strHtml = Week(objBrowser, 0, "1")
        Assert.Equal(5, Regex.Matches(strHtml, "day<br><span id=""lblDate").Count)
        Assert.DoesNotContain("Saturday", strHtml)
    End Sub

    <Fact>
    Public Sub AnAdministratorAddsAndRemovesStaffButNeverPastTheMaximum()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation(), strTag As String = Tag()
        ' Monday only, with at most 2 staff.
        Dim intShiftID As Integer = NewShift(intLocationID, "09:00", "17:00", 0, 2, 1)
        Dim intAnn As Integer = NewStaff(intLocationID, "Ann" & strTag), intBob As Integer = NewStaff(intLocationID, "Bob" & strTag), intCy As Integer = NewStaff(intLocationID, "Cy" & strTag)
        Dim intRosterID As Integer = SaveRoster(objBrowser, intLocationID, "Roster " & strTag, "03/04/2030", "03/10/2030")

        Assert.Contains("CmdOpenContactList(" & intShiftID & ", 1, 2)", objBrowser.Get("Roster.aspx?RosterID=" & intRosterID))
        ' Ann is placed, and adding her again to the same cell is refused. Bob then fills the
        ' second place, and Cy is refused at the maximum of 2.
        Assert.Contains(">true<", AddStaff(objBrowser, intRosterID, intAnn, intShiftID, 1, 1))
        Assert.Contains(">false<", AddStaff(objBrowser, intRosterID, intAnn, intShiftID, 1, 1))
        Assert.Contains(">true<", AddStaff(objBrowser, intRosterID, intBob, intShiftID, 1, 1))
        Assert.Contains(">false<", AddStaff(objBrowser, intRosterID, intCy, intShiftID, 1, 1))
        objBrowser.Get("Roster.aspx?RosterID=" & intRosterID)
        Dim strCell As String = Cell(objBrowser.Html, intShiftID, 1)
        Assert.Contains("Bob" & strTag, strCell)
        ' Ann's entry carries a delete call with staff, shift, week 1 and day 1, and the full cell
        ' offers no add link.
        Assert.Contains("CmdDeleteStaffShift(" & intAnn & ", " & intShiftID & ", 1, 1)", strCell)
        Assert.DoesNotContain("CmdOpenContactList", strCell)

        ' Removing Ann frees a place, so the add link comes back.
        Assert.Contains(">true<", Service(objBrowser, "wsStaffMember.asmx/DeleteStaffFromRosterShift", "RosterID", intRosterID, "StaffID", intAnn, "ShiftID", intShiftID, "WeekNum", 1, "WeekDayID", 1))
        strCell = Cell(objBrowser.Get("Roster.aspx?RosterID=" & intRosterID), intShiftID, 1)
        Assert.DoesNotContain("Ann" & strTag, strCell)
        Assert.Contains("CmdOpenContactList(" & intShiftID & ", 1, 2)", strCell)
        ' Cy, never placed, is among the staff offered for Monday's 9 to 5 shift in week 1.
        Assert.Contains("Cy" & strTag, Service(objBrowser, "wsStaffMember.asmx/GetAvailableStaff", "FullName", "", "RosterID", intRosterID, "WeekNum", 1, "ShiftID", intShiftID, "DayID", 1,
            "StartDate", "03/04/2030 09:00 AM", "EndDate", "03/04/2030 05:00 PM", "Casual", 0))
    End Sub

    <Fact>
    Public Sub AutoCreateFillsShiftsUpToTheirMinimumSkippingUnavailableStaff()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation(), strTag As String = Tag()
        ' The main shift needs 2 and allows 3, on Monday and Tuesday. The two coordinator shifts
        ' are one hour each on Monday, with exactly one place each.
        Dim intShiftID As Integer = NewShift(intLocationID, "09:00", "17:00", 2, 3, 1, 2)
        Dim intEarly As Integer = NewShift(intLocationID, "18:00", "19:00", 1, 1, 1), intLate As Integer = NewShift(intLocationID, "20:00", "21:00", 1, 1, 1)
        Database.Scalar("UPDATE tbl_VERSLocationShift SET IsCoordinatorShift = 1 WHERE pkShiftID IN (@p0, @p1)", intEarly, intLate)
        ' E is the only coordinator.
        Database.Scalar("UPDATE tbl_VERSStaffMember SET IsCoordinator = 1 WHERE pkStaffID = @p0", NewStaff(intLocationID, "E" & strTag))
        Dim intAway As Integer = NewStaff(intLocationID, "A" & strTag)
        For Each strName As String In {"B", "C", "D"}
            NewStaff(intLocationID, strName & strTag)
        Next
        ' A is away all of Monday 03/04/2030.
        Database.Scalar("INSERT INTO tbl_VERSStaffMemberAvailability (fkStaffID, UnavailableStart, UnavailableEnd) VALUES (@p0, '2030-03-04', '2030-03-04 23:59')", intAway)
        ' 03/04 to 03/11 is 8 days, so week 2 has one day.
        Dim intRosterID As Integer = SaveRoster(objBrowser, intLocationID, "Roster " & strTag, "03/04/2030", "03/11/2030")

        objBrowser.Get("Roster.aspx?RosterID=" & intRosterID)
        ' A plain refresh, with hdnRefresh "1", places nobody.
        Week(objBrowser, 0)
        Assert.Equal(0, Slots(intRosterID, intShiftID, 1))
        ' An empty hdnRefresh runs Auto Create. Monday and Tuesday each get 2 (the minimum, not
        ' the maximum of 3), and no other day gets any.
        Dim strHtml As String = Week(objBrowser, 0, "", "")
        Assert.Equal(2, Slots(intRosterID, intShiftID, 1))
        Assert.Equal(2, Slots(intRosterID, intShiftID, 2))
        Assert.Equal(0, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSRosterShift WHERE fkRosterID = @p0 AND WeekDay > 2", intRosterID)))
        ' A is skipped on Monday while away but placed on Tuesday, and E fills both coordinator
        ' shifts.
        Assert.DoesNotContain("A" & strTag, Cell(strHtml, intShiftID, 1))
        Assert.Contains("B" & strTag, Cell(strHtml, intShiftID, 1))
        Assert.Contains("A" & strTag, Cell(strHtml, intShiftID, 2))
        Assert.Contains("E" & strTag, Cell(strHtml, intEarly, 1))
        Assert.Contains("E" & strTag, Cell(strHtml, intLate, 1))
        ' Running Auto Create again keeps Monday at 2, so a cell already at its minimum gets no
        ' one more.
        Week(objBrowser, 0, "", "")
        Assert.Equal(2, Slots(intRosterID, intShiftID, 1))
        ' The second week holds only the roster's last day, a Monday.
        Week(objBrowser, 1, "", "")
        ' In week 2 only its single day is filled.
        Assert.Equal(1, CInt(Database.Scalar("SELECT COUNT(DISTINCT WeekDay) FROM tbl_VERSRosterShift WHERE fkRosterID = @p0 AND WeekNum = 2", intRosterID)))
    End Sub

    <Fact>
    Public Sub OnePersonsRosterShowsOnlyTheirShiftsWithAddLinksWhereTheyAreFree()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation(), strTag As String = Tag()
        ' At most 1 staff, Monday to Thursday.
        Dim intShiftID As Integer = NewShift(intLocationID, "09:00", "17:00", 0, 1, 1, 2, 3, 4)
        Dim intMe As Integer = NewStaff(intLocationID, "Me" & strTag), intOther As Integer = NewStaff(intLocationID, "Other" & strTag)
        ' Me is away on Wednesday 03/06.
        Database.Scalar("INSERT INTO tbl_VERSStaffMemberAvailability (fkStaffID, UnavailableStart, UnavailableEnd) VALUES (@p0, '2030-03-06', '2030-03-06 23:59')", intMe)
        Dim intRosterID As Integer = SaveRoster(objBrowser, intLocationID, "Roster " & strTag, "03/04/2030", "03/10/2030")
        ' GetLocationRoster lists the new roster for the location.
        Assert.Contains("<pkRosterID>" & intRosterID & "</pkRosterID>", Service(objBrowser, "rosterfunctions.asmx/GetLocationRoster", "LocationID", intLocationID))
        ' Other fills Monday's single place, and Me takes Tuesday.
        AddStaff(objBrowser, intRosterID, intOther, intShiftID, 1, 1)
        AddStaff(objBrowser, intRosterID, intMe, intShiftID, 1, 2)

        ' With StaffID the page shows no other names and no Auto Create button.
        Dim strHtml As String = objBrowser.Get("Roster.aspx?RosterID=" & intRosterID & "&StaffID=" & intMe)
        Assert.DoesNotContain("Other" & strTag, strHtml)
        Assert.DoesNotContain("btnAutoCreate", strHtml)
        ' Monday shows MAX because it is full, Tuesday shows Me, Wednesday shows N/A because Me is
        ' away, and Thursday still offers the add link with day 4.
        Assert.Contains("MAX", Cell(strHtml, intShiftID, 1))
        Assert.Contains("Me" & strTag, Cell(strHtml, intShiftID, 2))
        Assert.Contains("N/A", Cell(strHtml, intShiftID, 3))
        Assert.Contains("CmdOpenContactList(" & intShiftID & ", 4, 1)", Cell(strHtml, intShiftID, 4))
        ' After Me is added on Thursday, that cell shows Me.
        AddStaff(objBrowser, intRosterID, intMe, intShiftID, 1, 4)
        Assert.Contains("Me" & strTag, Cell(objBrowser.Get("Roster.aspx?RosterID=" & intRosterID & "&StaffID=" & intMe), intShiftID, 4))
    End Sub

    <Fact>
    Public Sub DayNoteIsSavedShownAgainAndDeletedWhenEmptied()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intRosterID As Integer = SaveRoster(objBrowser, NewLocation(), "Roster " & Tag(), "03/04/2030", "03/17/2030")
        ' The note is stored for week 2, day 3.
        Service(objBrowser, "wsStaffMember.asmx/AddRosterNotes", "RosterID", intRosterID, "WeekNum", 2, "WeekdayID", 3, "RosterNotes", "Stocktake & count")
        objBrowser.Get("Roster.aspx?RosterID=" & intRosterID)
        ' Week 1 does not show the note.
        Assert.DoesNotContain("Stocktake", objBrowser.Html)
        ' In week 2 the note fills txtNotes3, which saves on blur, with the ampersand escaped.
        Assert.Matches("id=""txtNotes3""[^>]*onblur=""SaveRosterNotes\(3\);""[^>]*>Stocktake &amp; count<", Week(objBrowser, 1))
        ' Saving an empty note deletes the stored row rather than keeping it empty.
        Service(objBrowser, "wsStaffMember.asmx/AddRosterNotes", "RosterID", intRosterID, "WeekNum", 2, "WeekdayID", 3, "RosterNotes", "")
        Assert.Equal(0, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSNotes WHERE fkRosterID = @p0", intRosterID)))
        objBrowser.Get("Roster.aspx?RosterID=" & intRosterID)
        ' Week 2 then shows the note box empty.
        Assert.Matches("<div id=""txtNotes3""[^>]*></div>", Week(objBrowser, 1))
    End Sub

    ''' <summary>Rules 1-3 of tbl_VERSRules: weekend shifts of part-time staff, hours a day at full
    ''' time, the access level each shift needs. Each check names who breaks its rule, not who keeps it.</summary>
    <Fact>
    Public Sub EachValidationReportsWhoBreaksItsRuleAndNotWhoKeepsIt()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intLocationID As Integer = NewLocation(), strTag As String = Tag()
        ' Both shifts run every day with up to 9 staff: "00:00" to "00:00" is the long shift, and
        ' 09:00 to 10:00 the one-hour shift.
        Dim intAllDay As Integer = NewShift(intLocationID, "00:00", "00:00", 0, 9, 1, 2, 3, 4, 5, 6, 7)
        Dim intHour As Integer = NewShift(intLocationID, "09:00", "10:00", 0, 9, 1, 2, 3, 4, 5, 6, 7)
        Dim intRosterID As Integer = SaveRoster(objBrowser, intLocationID, "Roster " & strTag, "03/04/2030", "03/17/2030")
        ' Both part-timers have FTE 0.5 and access level 9. NoWeekend works only Monday of week 1,
        ' and Weekends works Saturday and Sunday in both weeks.
        Dim intNoWeekend As Integer = NewStaff(intLocationID, "NoWeekend" & strTag, 9, 0.5), intWeekends As Integer = NewStaff(intLocationID, "Weekends" & strTag, 9, 0.5)
        AddStaff(objBrowser, intRosterID, intNoWeekend, intAllDay, 1, 1)
        For Each intDay As Integer In {6, 7}
            AddStaff(objBrowser, intRosterID, intWeekends, intAllDay, 1, intDay)
            AddStaff(objBrowser, intRosterID, intWeekends, intAllDay, 2, intDay)
        Next
        ' Both are at FTE 1. Short works one hour on Tuesday of week 1 and Full works the long
        ' shift that day, so only Short is reported, with the week and day.
        Dim intShort As Integer = NewStaff(intLocationID, "Short" & strTag, 9), intFull As Integer = NewStaff(intLocationID, "Full" & strTag, 9)
        AddStaff(objBrowser, intRosterID, intShort, intHour, 1, 2)
        AddStaff(objBrowser, intRosterID, intFull, intAllDay, 1, 2)
        ' Alone, at level 0, works Wednesday without anyone else and is reported. Junior, at level
        ' 0, shares Thursday with Senior at level 9, and neither is reported.
        Dim intAlone As Integer = NewStaff(intLocationID, "Alone" & strTag), intJunior As Integer = NewStaff(intLocationID, "Junior" & strTag), intSenior As Integer = NewStaff(intLocationID, "Senior" & strTag, 9)
        AddStaff(objBrowser, intRosterID, intAlone, intAllDay, 1, 3)
        AddStaff(objBrowser, intRosterID, intJunior, intAllDay, 1, 4)
        AddStaff(objBrowser, intRosterID, intSenior, intAllDay, 1, 4)

        ' The same arguments go to every check; an Object array passed as the ParamArray is used
        ' as the pairs themselves.
        Dim arrArgs() As Object = {"RosterID", intRosterID, "TotalWeeks", 2}
        Dim strWeekend As String = Service(objBrowser, "wsRosterValidation.asmx/ValidateWeekendShifts", arrArgs)
        Dim strHours As String = Service(objBrowser, "wsRosterValidation.asmx/ValidateCompletedHours", arrArgs)
        Dim strLevel As String = Service(objBrowser, "wsRosterValidation.asmx/ValidateShiftLevel", arrArgs)
        Assert.Contains("NoWeekend" & strTag, strWeekend)
        Assert.DoesNotContain("Weekends" & strTag, strWeekend)
        Assert.Contains("Short" & strTag, strHours)
        Assert.Contains("(Week 1 - Tuesday)", strHours)
        Assert.DoesNotContain("Full" & strTag, strHours)
        Assert.Contains("Alone" & strTag, strLevel)
        Assert.Contains("(Week 1 - Wednesday)", strLevel)
        Assert.DoesNotContain("Junior" & strTag, strLevel)
        Assert.DoesNotContain("Senior" & strTag, strLevel)

        ' ValidateRoster gathers the three checks under PartTime, HoursCompleted and AccessLevel,
        ' each with exactly one Table entry, three in all.
        Dim strAll As String = Service(objBrowser, "wsRosterValidation.asmx/ValidateRoster", arrArgs)
        Assert.Matches("<PartTime>\s*<Table>\s*<pkStaffID>" & intNoWeekend & "<", strAll)
        Assert.Matches("<HoursCompleted>\s*<Table>\s*<pkStaffID>" & intShort & "<", strAll)
        Assert.Matches("<AccessLevel>\s*<Table>\s*<pkStaffID>" & intAlone & "<", strAll)
        Assert.Equal(3, Regex.Matches(strAll, "<Table>").Count)
        ' The roster page calls CmdValidate.
        Assert.Contains("CmdValidate();", objBrowser.Get("Roster.aspx?RosterID=" & intRosterID))
    End Sub
End Class
