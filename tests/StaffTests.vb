Imports System.Text.RegularExpressions

''' <summary>Staff, their availability, absence types, rules, the staff service and contact selection.</summary>
Public Class StaffTests

    ''' <summary>
    ''' Inserts a staff member whose first name is always 'Test' and returns the new ID from NewID.
    ''' Only a location ID above zero adds a link row marking that location as the member's default,
    ''' so the default of 0 leaves the member with no location at all.
    ''' </summary>
    Private Shared Function NewStaff(ByVal strLastName As String, Optional ByVal intLocationID As Integer = 0, Optional ByVal blnCasual As Boolean = False, Optional ByVal blnArchive As Boolean = False) As Integer
        Dim intStaffID As Integer = NewID("INSERT INTO tbl_VERSStaffMember (FirstName, LastName, Casual, Archive) VALUES ('Test', @p0, @p1, @p2)", strLastName, blnCasual, blnArchive)
        If intLocationID > 0 Then Database.Scalar("INSERT INTO tbl_VERSLocationStaff (fkStaffID, fkLocationID, IsDefault) VALUES (@p0, @p1, 1)", intStaffID, intLocationID)
        Return intStaffID
    End Function

    Private Shared Function NewLocation() As Integer
        ' Tag() makes each location name distinct. MaxLeaveAllow is fixed at 1, and the
        ' leave-count check in the staff-service test expects exactly that value back.
        Return NewID("INSERT INTO tbl_VERSLocation (LocationName, MaxLeaveAllow, Archive) VALUES (@p0, 1, 0)", "zzStaff" & Tag())
    End Function

    Private Shared Function NewRoster(ByVal intLocationID As Integer) As Integer
        ' The roster runs from 7 to 20 January 2030, so the 8 January 2030 shift times used by
        ' AvailableStaff fall inside it.
        Return NewID("INSERT INTO tbl_VERSRoster (fkLocationID, RosterName, StartDate, EndDate) VALUES (@p0, 'R', '2030-01-07', '2030-01-20')", intLocationID)
    End Function

    ''' <summary>A browser logged on as a new user of the type given (2 read-only administrator, 3 user).</summary>
    Private Shared Function LogOnAs(ByVal intUserType As Integer) As Browser
        ' Tag() gives every call its own user name, and the fixed password 'pw' inserted below is
        ' the one passed to LogOn straight after.
        Dim strName As String = "st" & Tag()
        Database.Scalar("INSERT INTO tbl_VERSUsers (Username, Password, UserType, FirstName, LastName, LogonStatus) VALUES (@p0, 'pw', @p1, 'S', 'T', 1)", strName, intUserType)
        Dim objBrowser As New Browser()
        objBrowser.LogOn(strName, "pw")
        Return objBrowser
    End Function

    Private Shared Function Admin() As Browser
        ' The tests treat a browser logged on with LogOn's default arguments as the account whose
        ' posts take effect, and compare the restricted users against it.
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Return objBrowser
    End Function

    Private Shared Function Fields(ByVal ParamArray arrPairs() As Object) As Dictionary(Of String, String)
        ' Takes arguments as name/value pairs and converts every value with CStr, so
        ' Fields("hdnSortBy", -3) maps "hdnSortBy" to "-3". A repeated name keeps its last value,
        ' and an odd count fails on arrPairs(i + 1).
        Dim colFields As New Dictionary(Of String, String)
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            colFields(CStr(arrPairs(i))) = CStr(arrPairs(i + 1))
        Next
        Return colFields
    End Function

    Private Shared Function Count(ByVal strSQL As String, ByVal ParamArray arrValues() As Object) As Integer
        ' Only called with COUNT(*) queries, which return exactly one row, so CInt always has a
        ' number to convert.
        Return CInt(Database.Scalar(strSQL, arrValues))
    End Function

    ' Staff.aspx: posts the list back the way its script does, with the archive boxes as they are ticked.
    Private Shared Function PostStaff(ByVal objBrowser As Browser, ByVal ParamArray arrPairs() As Object) As String
        ' A real browser posts only the boxes that are ticked. Re-adding each box that is checked
        ' in the current HTML keeps archive flags as they stand, because otherwise the post would
        ' untick every row. A pair passed explicitly wins, since existing keys are not
        ' overwritten.
        Dim colFields As Dictionary(Of String, String) = Fields(arrPairs)
        For Each objBox As Match In Regex.Matches(objBrowser.Html, "type=""checkbox"" name=""([^""]+)"" checked")
            If Not colFields.ContainsKey(objBox.Groups(1).Value) Then colFields(objBox.Groups(1).Value) = "on"
        Next
        ' Carries the page number shown in the current HTML so the post stays on the same page. If
        ' the box is missing, the match is empty and an empty value is posted.
        If Not colFields.ContainsKey("txtPageNum") Then colFields("txtPageNum") = Regex.Match(objBrowser.Html, "id=""txtPageNum""[^>]*value=""(\d+)""").Groups(1).Value
        Return objBrowser.Post(colFields)
    End Function

    Private Shared Function FirstStaffID(ByVal strHtml As String) As String
        ' Returns the first hidden staff ID in the markup, which is the top row of the list, or an
        ' empty string when the list has no rows.
        Return Regex.Match(strHtml, "hdnStaffID""[^>]*value=""(\d+)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub StaffListSortsEitherWayPagesArchivesAndOpensTheRecord()
        ' The page must have a second page. Row 11 is asserted below to head page 2, so the list
        ' shows 10 rows a page and needs at least 11 staff.
        While Count("SELECT COUNT(*) FROM tbl_VERSStaffMember") < 11
            NewStaff("zz" & Tag())
        End While
        Dim strName As String = "zz" & Tag()
        Dim intStaffID As Integer = NewStaff(strName)
        ' An access level of 1000000 plus the member's own ID puts this member at the top of sort
        ' -3 (AccessLevel descending), unless a later row was given a bigger value in the same
        ' way.
        Database.Scalar("UPDATE tbl_VERSStaffMember SET AccessLevel = 1000000 + pkStaffID WHERE pkStaffID = @p0", intStaffID)
        Dim objBrowser As Browser = Admin()
        objBrowser.Get("Staff.aspx")
        ' The absolute sort code picks the column, and a negative code means descending. Slot 0 is
        ' a placeholder because code 0 is skipped. For example, -3 becomes "ORDER BY AccessLevel
        ' DESC, pkStaffID".
        Dim arrColumns() As String = {"", "FirstName", "LastName", "AccessLevel", "IsSupervisor", "IsCoordinator", "Casual"}
        For intSort As Integer = -6 To 6
            If intSort = 0 Then Continue For
            PostStaff(objBrowser, "hdnSortBy", intSort)
            ' The expected top row uses the same ordering with pkStaffID as the tie-breaker, so
            ' the page must break ties on equal columns by ascending ID for this to hold.
            Assert.Equal(Database.Scalar("SELECT TOP 1 pkStaffID FROM tbl_VERSStaffMember ORDER BY " & arrColumns(Math.Abs(intSort)) & If(intSort < 0, " DESC", "") & ", pkStaffID").ToString, FirstStaffID(objBrowser.Html))
        Next
        ' With the list sorted by FirstName, hdnDir 1 moves one page forward. Page 2 must then
        ' start at the 11th row in FirstName, pkStaffID order.
        PostStaff(objBrowser, "hdnSortBy", 1, "hdnDir", 1)
        Assert.Matches("id=""txtPageNum""[^>]*value=""2""", objBrowser.Html)
        Assert.Equal(Database.Scalar("SELECT pkStaffID FROM (SELECT pkStaffID, ROW_NUMBER() OVER (ORDER BY FirstName, pkStaffID) AS RowNum FROM tbl_VERSStaffMember) AS p WHERE RowNum = 11").ToString, FirstStaffID(objBrowser.Html))

        ' Going back to page 1 with sort -3 brings the raised access level to the top, and the
        ' row's edit link must call CmdEditStaff with its ID.
        PostStaff(objBrowser, "hdnSortBy", -3, "txtPageNum", 1)
        Assert.Equal(intStaffID.ToString, FirstStaffID(objBrowser.Html))
        Assert.Contains("CmdEditStaff(&#39;" & intStaffID & "&#39;)", objBrowser.Html)
        ' Controls in the same list row share a name prefix. Taking the prefix of the hidden ID
        ' that holds this member's value and appending $chkArchive names that row's archive box.
        Dim strBox As String = Regex.Match(objBrowser.Html, "name=""([^""]+)\$hdnStaffID""[^>]*value=""" & intStaffID & """").Groups(1).Value & "$chkArchive"
        ' Posting hdnArchive with the box ticked must set Archive in the table and render the box
        ' ticked again.
        PostStaff(objBrowser, "hdnArchive", 1, strBox, "on")
        Assert.True(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSStaffMember WHERE pkStaffID = @p0", intStaffID)))
        Assert.Matches("name=""" & Regex.Escape(strBox) & """ checked", objBrowser.Html)
        ' Removing the checked attribute from the stored HTML stops PostStaff from re-adding the
        ' box, which is how the test unticks it. The archive post that follows must then clear the
        ' flag.
        objBrowser.Html = objBrowser.Html.Replace("name=""" & strBox & """ checked", "name=""" & strBox & """")
        PostStaff(objBrowser, "hdnArchive", 1)
        Assert.False(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSStaffMember WHERE pkStaffID = @p0", intStaffID)))
        ' The edit page for the member must show the saved last name as a field value.
        Assert.Contains("value=""" & strName & """", objBrowser.Get("ManageStaff.aspx?StaffID=" & intStaffID))
    End Sub

    <Fact>
    Public Sub ArchivedStaffAreHiddenFromAUserWhoIsNotAnAdministrator()
        Dim strName As String = "zz" & Tag()
        ' The archived member is given the top AccessLevel so that, with sort -3, the member would
        ' appear on the first page if the list included it.
        Dim intStaffID As Integer = NewStaff(strName, blnArchive:=True)
        Database.Scalar("UPDATE tbl_VERSStaffMember SET AccessLevel = 1000000 + pkStaffID WHERE pkStaffID = @p0", intStaffID)
        Assert.Contains(strName, Admin().Get("Staff.aspx?SortBy=-3"))
        Dim strHtml As String = LogOnAs(3).Get("Staff.aspx?SortBy=-3")
        ' The heading text proves the user got a real list, so the missing name is a filtered row
        ' and not an empty or refused page.
        Assert.Contains("Click To Edit Staff", strHtml)
        Assert.DoesNotContain(strName, strHtml)
        Assert.DoesNotContain("javascript:CmdArchive()", strHtml)
    End Sub

    <Fact>
    Public Sub StaffNamesAreShownAsTextAndAPageBoxThatIsNotANumberShowsPage1()
        ' The name holds &, < and >. The page passes only if it emits the HtmlEncode form between
        ' tags rather than raw markup.
        Dim strName As String = "Smith & <Jones> " & Tag()
        Dim intStaffID As Integer = NewStaff(strName)
        Database.Scalar("UPDATE tbl_VERSStaffMember SET AccessLevel = 1000000 + pkStaffID WHERE pkStaffID = @p0", intStaffID)
        Dim objBrowser As Browser = Admin()
        Assert.Contains(">" & System.Net.WebUtility.HtmlEncode(strName) & "<", objBrowser.Get("Staff.aspx?SortBy=-3"))
        ' A page box that is not a number falls back to page 1. The top row is still this member,
        ' so the -3 sort from the query string survives the postback.
        PostStaff(objBrowser, "txtPageNum", "x")
        Assert.Matches("id=""txtPageNum""[^>]*value=""1""", objBrowser.Html)
        Assert.Equal(intStaffID.ToString, FirstStaffID(objBrowser.Html))
    End Sub

    <Fact>
    Public Sub StaffDetailsAreSavedUnderTheNewIDLoadedAndUpdatedAndReadOnlyForAUser()
        Dim intHome As Integer = NewLocation(), intOther As Integer = NewLocation()
        Dim strName As String = "zz" & Tag()
        Dim objBrowser As Browser = Admin()
        ' Opening the page with no StaffID gives the blank form, so the save below, with an empty
        ' contact ID, creates a new member.
        Assert.Contains("Cash Trained", objBrowser.Get("ManageStaff.aspx"))
        ' From the asserts that follow: label 1 sets IsSupervisor, label 2 sets Casual and label 3
        ' sets IsCoordinator. selListLocation is comma-separated, and selLocation chooses which
        ' link is the default.
        objBrowser.Post(Fields("hdnSave", 1, "hdnContactID", "", "txtFirstName", "Ann", "txtLastName", strName, "txtEmployeeID", "E1", "txtLevel", 3, "txtFTE", "0.5", "txtNotes", "note",
            "chkSystemLabel2", "on", "chkSystemLabel3", "on", "selLocation", intHome, "selListLocation", intHome & "," & intOther))
        ' The last name is unique through Tag(), so it finds the single row the save created.
        Dim intStaffID As Integer = CInt(Database.Scalar("SELECT pkStaffID FROM tbl_VERSStaffMember WHERE LastName = @p0", strName))
        ' After the save, the page carries the new ID in its hidden field, so later posts from
        ' this browser update that row instead of inserting another.
        Assert.Matches("id=""hdnStaffID""[^>]*value=""" & intStaffID & """", objBrowser.Html)
        ' The text ">Weekly<" must appear exactly once on the page returned by the save.
        Assert.Single(Regex.Matches(objBrowser.Html, ">Weekly<"))
        ' Expected values, traced from the post: labels 2 and 3 ticked and label 1 not, so Casual
        ' 1, IsCoordinator 1, IsSupervisor 0, plus FTE 0.5 and AccessLevel 3 from txtLevel.
        Assert.True(CBool(Database.Scalar("SELECT IsCoordinator FROM tbl_VERSStaffMember WHERE pkStaffID = @p0 AND Casual = 1 AND IsSupervisor = 0 AND FTE = 0.5 AND AccessLevel = 3", intStaffID)))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM tbl_VERSLocationStaff WHERE fkStaffID = @p0", intStaffID))
        Assert.Equal(intHome, CInt(Database.Scalar("SELECT fkLocationID FROM tbl_VERSLocationStaff WHERE fkStaffID = @p0 AND IsDefault = 1", intStaffID)))

        Dim strHtml As String = objBrowser.Get("ManageStaff.aspx?StaffID=" & intStaffID)
        Assert.Contains("value=""Ann""", strHtml)
        Assert.Contains("name=""chkSystemLabel3"" checked", strHtml)
        Assert.Contains("<option selected=""selected"" value=""" & intHome & """", strHtml)
        ' The tempered pattern cannot cross a </select>, so the selected option for intOther must
        ' lie inside the selListLocation list and not in another select on the page.
        Assert.Matches(New Regex("id=""selListLocation""(?:(?!</select>).)*<option selected=""selected"" value=""" & intOther & """", RegexOptions.Singleline), strHtml)
        Assert.Contains("StaffAvailability.aspx?StaffID=" & intStaffID, strHtml)
        ' Labels 2 and 3 are left out, so Casual is reset to 0. Listing only intOther must delete
        ' the intHome link and make intOther the default, leaving one link.
        objBrowser.Post(Fields("hdnSave", 1, "txtFirstName", "Bea", "txtLastName", strName, "chkSystemLabel1", "on", "selLocation", intOther, "selListLocation", intOther))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tbl_VERSStaffMember WHERE LastName = @p0 AND FirstName = 'Bea' AND IsSupervisor = 1 AND Casual = 0", strName))
        Assert.Equal(intOther, CInt(Database.Scalar("SELECT fkLocationID FROM tbl_VERSLocationStaff WHERE fkStaffID = @p0 AND IsDefault = 1", intStaffID)))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tbl_VERSLocationStaff WHERE fkStaffID = @p0", intStaffID))

        Dim objUser As Browser = LogOnAs(3)
        strHtml = objUser.Get("ManageStaff.aspx?StaffID=" & intStaffID)
        ' A type 3 user gets a disabled Add button and the script flag "if (1)". The post that
        ' follows must leave the first name unchanged.
        Assert.Matches("id=""btnAdd""[^>]*disabled", strHtml)
        Assert.Contains("if (1)", strHtml)
        objUser.Post(Fields("hdnSave", 1, "txtFirstName", "Cy", "txtLastName", strName))
        Assert.Equal("Bea", CStr(Database.Scalar("SELECT FirstName FROM tbl_VERSStaffMember WHERE pkStaffID = @p0", intStaffID)))
    End Sub

    Private Shared Function AddPeriod(ByVal objBrowser As Browser, ByVal strStart As String, ByVal strEnd As String, ByVal intTypeID As Integer, ByVal strRecurrence As String, ByVal intOccurrences As Integer) As String
        ' The dates are month/day/year text. An empty recurrence adds a single period, and
        ' intOccurrences is the number of periods in a series.
        Return objBrowser.Post(Fields("hdnAddNew", 1, "hdnSDate", strStart, "hdnEDate", strEnd, "hdnReason", intTypeID, "hdnRecurrence", strRecurrence, "hdnOccurrences", intOccurrences))
    End Function

    <Fact>
    Public Sub UnavailablePeriodsAreListedWithTheirTypeAddedWeeklyAndDeleted()
        Dim intStaffID As Integer = NewStaff("zz" & Tag())
        Dim strType As String = "Leave" & Tag()
        Dim intTypeID As Integer = NewID("INSERT INTO tbl_VERSAbsenceType (AbsenceType) VALUES (@p0)", strType)
        Dim objBrowser As Browser = Admin()
        objBrowser.Get("StaffAvailability.aspx?StaffID=" & intStaffID)
        AddPeriod(objBrowser, "03/05/2030 9:00 AM", "03/05/2030 5:00 PM", intTypeID, "", 1)
        ' The list shows the start with seconds added, and the absence type by its name.
        Assert.Contains("03/05/2030 9:00:00 AM", objBrowser.Html)
        Assert.Contains(strType, objBrowser.Html)
        ' A weekly series of 2 from 1–2 April adds a second copy seven days on, 8–9 April, which
        ' the next two lines check.
        AddPeriod(objBrowser, "04/01/2030 9:00 AM", "04/02/2030 5:00 PM", intTypeID, "Weekly", 2)
        Assert.Contains("04/08/2030 9:00:00 AM", objBrowser.Html)
        Assert.Contains("04/09/2030 5:00:00 PM", objBrowser.Html)
        ' The lowest availability ID for this member is the 03/05 period, since it was added
        ' first.
        Dim intID As Integer = CInt(Database.Scalar("SELECT MIN(pkAvailabilityID) FROM tbl_VERSStaffMemberAvailability WHERE fkStaffID = @p0", intStaffID))
        Dim objUser As Browser = LogOnAs(3)
        objUser.Get("StaffAvailability.aspx?StaffID=" & intStaffID)
        objUser.Post(Fields("hdnDelete", 1, "hdnAvailableID", intID))
        AddPeriod(objUser, "05/06/2030 9:00 AM", "05/06/2030 5:00 PM", intTypeID, "", 1)
        ' The admin's posts made 1 + 2 = 3 periods. If the user's delete or add had taken effect,
        ' the admin's delete below could not leave exactly 2 and remove 03/05, so both user posts
        ' must be ignored.
        Assert.Equal(3, Count("SELECT COUNT(*) FROM tbl_VERSStaffMemberAvailability WHERE fkStaffID = @p0", intStaffID))
        objBrowser.Post(Fields("hdnDelete", 1, "hdnAvailableID", intID))
        Assert.DoesNotContain("03/05/2030", objBrowser.Html)
        Assert.Equal(2, Count("SELECT COUNT(*) FROM tbl_VERSStaffMemberAvailability WHERE fkStaffID = @p0", intStaffID))
    End Sub

    <Fact>
    Public Sub AMonthlySeriesOfThreeAddsThreePeriodsAMonthApart()
        Dim intStaffID As Integer = NewStaff("zz" & Tag())
        Dim intTypeID As Integer = NewID("INSERT INTO tbl_VERSAbsenceType (AbsenceType) VALUES (@p0)", "Leave" & Tag())
        Dim objBrowser As Browser = Admin()
        objBrowser.Get("StaffAvailability.aspx?StaffID=" & intStaffID)
        ' A monthly series of 3 starting 15–16 January must repeat on the same days in February
        ' and March, with the times unchanged.
        AddPeriod(objBrowser, "01/15/2030 9:00 AM", "01/16/2030 5:00 PM", intTypeID, "Monthly", 3)
        Assert.Equal(3, Count("SELECT COUNT(*) FROM tbl_VERSStaffMemberAvailability WHERE fkStaffID = @p0", intStaffID))
        For Each strMonth As String In {"01", "02", "03"}
            Assert.Contains(strMonth & "/15/2030 9:00:00 AM", objBrowser.Html)
            Assert.Contains(strMonth & "/16/2030 5:00:00 PM", objBrowser.Html)
        Next
    End Sub

    <Fact>
    Public Sub AbsenceTypesAreAddedRenamedAndDeletedAndReadOnlyForType2()
        Dim strName As String = "Type" & Tag()
        Dim objBrowser As Browser = Admin()
        objBrowser.Get("ManageAbsenceType.aspx")
        ' A post with no absence ID loaded adds a new type, and the page must list it.
        Assert.Contains(strName, objBrowser.Post(Fields("txtAbsenceType", strName)))
        Dim intID As Integer = CInt(Database.Scalar("SELECT pkAbsenceTypeID FROM tbl_VERSAbsenceType WHERE AbsenceType = @p0", strName))
        Assert.Contains("value=""" & strName & """", objBrowser.Get("ManageAbsenceType.aspx?AbsenceID=" & intID))
        ' The form was loaded with AbsenceID, so this post renames that same row and adds no new
        ' one.
        objBrowser.Post(Fields("txtAbsenceType", strName & "x"))
        Assert.Equal(strName & "x", CStr(Database.Scalar("SELECT AbsenceType FROM tbl_VERSAbsenceType WHERE pkAbsenceTypeID = @p0", intID)))
        Dim objReadOnly As Browser = LogOnAs(2)
        Assert.Matches("id=""btnUpdate""[^\n]*disabled", objReadOnly.Get("ManageAbsenceType.aspx"))
        ' The read-only user's delete must leave the renamed type listed for the admin.
        objReadOnly.Post(Fields("hdnDelete", 1, "hdnAbsenceID", intID))
        Assert.Contains(strName & "x", objBrowser.Get("ManageAbsenceType.aspx"))
        objBrowser.Post(Fields("hdnDelete", 1, "hdnAbsenceID", intID))
        Assert.DoesNotContain(strName, objBrowser.Html)
        ' Scalar gives back no value once the row is gone, and Assert.Null accepts that.
        Assert.Null(Database.Scalar("SELECT AbsenceType FROM tbl_VERSAbsenceType WHERE pkAbsenceTypeID = @p0", intID))
    End Sub

    <Fact>
    Public Sub RulesAreListedAndChangedButNotByType2()
        Dim strName As String = "Rule" & Tag()
        Dim intID As Integer = NewID("INSERT INTO tbl_VERSRules (RuleName, RuleValue) VALUES (@p0, '5')", strName)
        Dim objBrowser As Browser = Admin()
        Dim strHtml As String = objBrowser.Get("ManageRules.aspx")
        ' The list must link rules 1 and 3, so those rule IDs must already exist in the table.
        Assert.Contains("ManageRules.aspx?RuleID=1", strHtml)
        Assert.Contains("ManageRules.aspx?RuleID=3", strHtml)
        Assert.Contains("value=""" & strName & """", objBrowser.Get("ManageRules.aspx?RuleID=" & intID))
        ' The rule was loaded by RuleID on the line before, so this post updates its name and
        ' value in place.
        Assert.Contains(strName & "x", objBrowser.Post(Fields("txtRuleName", strName & "x", "txtRuleValue", "7")))
        Assert.Equal("7", CStr(Database.Scalar("SELECT RuleValue FROM tbl_VERSRules WHERE pkRuleID = @p0 AND RuleName = @p1", intID, strName & "x")))
        Dim objReadOnly As Browser = LogOnAs(2)
        Assert.Matches("id=""btnUpdate""[^\n]*disabled", objReadOnly.Get("ManageRules.aspx?RuleID=" & intID))
        objReadOnly.Post(Fields("txtRuleValue", "9"))
        Assert.Equal("7", CStr(Database.Scalar("SELECT RuleValue FROM tbl_VERSRules WHERE pkRuleID = @p0", intID)))
        ' Removes the rule the test added so it does not stay in the list.
        Database.Scalar("DELETE FROM tbl_VERSRules WHERE pkRuleID = @p0", intID)
    End Sub

    Private Shared Function AvailableStaff(ByVal objBrowser As Browser, ByVal intRosterID As Integer, ByVal strName As String, ByVal intCasual As Integer) As String
        ' The query fixes week 1, shift 1, day 2 and 8 January 2030 from 9 AM to 5 PM. FullName
        ' narrows the list by name, and Casual picks casual (1) or non-casual (0) staff.
        Return objBrowser.Get("wsStaffMember.asmx/GetAvailableStaff?FullName=" & strName & "&RosterID=" & intRosterID & "&WeekNum=1&ShiftID=1&DayID=2&StartDate=" &
            Uri.EscapeDataString("01/08/2030 9:00 AM") & "&EndDate=" & Uri.EscapeDataString("01/08/2030 5:00 PM") & "&Casual=" & intCasual)
    End Function

    <Fact>
    Public Sub StaffServiceListsStaffCountsLeaveOffersStaffForAShiftAndSavesNotes()
        Dim strTag As String = Tag()
        Dim intLocationID As Integer = NewLocation(), intRosterID As Integer = NewRoster(intLocationID)
        Dim intStaffA As Integer = NewStaff("zzA" & strTag, intLocationID), intStaffC As Integer = NewStaff("zzC" & strTag, intLocationID, True)
        Dim intStaffD As Integer = NewStaff("zzD" & strTag, intLocationID)
        ' Staff member D fills slot 1 of the very shift that AvailableStaff asks about, so D must
        ' not be offered for it.
        Database.Scalar("INSERT INTO tbl_VERSRosterShift (fkRosterID, fkStaffID, fkShiftID, WeekNum, WeekDay, SlotNo) VALUES (@p0, @p1, 1, 1, 2, 1)", intRosterID, intStaffD)
        Dim objBrowser As Browser = Admin()
        Assert.Contains("zzA" & strTag, objBrowser.Get("wsStaffMember.asmx/GetStaffMember"))
        Assert.Contains("<LastName>zzC" & strTag, objBrowser.Get("wsStaffMember.asmx/GetStaffMemberByID?StaffID=" & intStaffC))

        ' With Casual 0, only A of the three is offered: C is casual and D is already rostered.
        ' Casual 1 reverses this for A and C.
        Dim strHtml As String = AvailableStaff(objBrowser, intRosterID, "", 0)
        Assert.Contains("zzA" & strTag, strHtml)
        Assert.DoesNotContain("zzC" & strTag, strHtml)
        Assert.DoesNotContain("zzD" & strTag, strHtml)
        strHtml = AvailableStaff(objBrowser, intRosterID, "", 1)
        Assert.Contains("zzC" & strTag, strHtml)
        Assert.DoesNotContain("zzA" & strTag, strHtml)
        ' Filtering on C's name while asking for non-casual staff must return no staff records at
        ' all.
        Assert.DoesNotContain("<pkStaffID>", AvailableStaff(objBrowser, intRosterID, "zzC" & strTag, 0))

        ' A is marked unavailable from noon on 8 January, which overlaps the 9 AM–5 PM window
        ' checked next.
        Database.Scalar("INSERT INTO tbl_VERSStaffMemberAvailability (fkStaffID, UnavailableStart, UnavailableEnd) VALUES (@p0, '2030-01-08 12:00', '2030-01-10 00:00')", intStaffA)
        strHtml = objBrowser.Get("wsStaffMember.asmx/CheckCurrentLeaveCount?StaffID=" & intStaffC & "&StartDate=" & Uri.EscapeDataString("01/08/2030 9:00 AM") & "&EndDate=" & Uri.EscapeDataString("01/08/2030 5:00 PM"))
        ' Asked about C, the service reports the location's limit of 1 and counts A as the one
        ' member on leave.
        Assert.Contains("<MaxLeaveAllow>1</MaxLeaveAllow>", strHtml)
        Assert.Contains("<OnLeaveCount>1</OnLeaveCount>", strHtml)

        objBrowser.Get("wsStaffMember.asmx/AddRosterNotes?RosterID=" & intRosterID & "&WeekNum=1&WeekdayID=3&RosterNotes=note" & strTag)
        ' Notes are stored under the roster, week number and weekday that were passed in.
        Assert.Equal("note" & strTag, CStr(Database.Scalar("SELECT Notes FROM tbl_VERSNotes WHERE fkRosterID = @p0 AND WeekNum = 1 AND WeekDayID = 3", intRosterID)))
    End Sub

    <Fact>
    Public Sub AStaffMemberAlreadyUnavailableIsNotOfferedByGetAvailableStaff()
        Dim strTag As String = Tag()
        Dim intLocationID As Integer = NewLocation(), intRosterID As Integer = NewRoster(intLocationID)
        NewStaff("zzA" & strTag, intLocationID)
        Dim intStaffB As Integer = NewStaff("zzB" & strTag, intLocationID)
        ' B's gap covers only 4 PM to 6 PM, yet it overlaps the end of the 9 AM–5 PM shift, and
        ' that is enough to keep B off the list.
        Database.Scalar("INSERT INTO tbl_VERSStaffMemberAvailability (fkStaffID, UnavailableStart, UnavailableEnd) VALUES (@p0, '2030-01-08 16:00', '2030-01-08 18:00')", intStaffB)
        Dim strHtml As String = AvailableStaff(Admin(), intRosterID, "", 0)
        Assert.Contains("zzA" & strTag, strHtml)
        Assert.DoesNotContain("zzB" & strTag, strHtml)
    End Sub

    <Fact>
    Public Sub ContactSelectionListsContactsOrServesTheRosterSlotItWasOpenedFor()
        Dim objBrowser As Browser = Admin()
        ' Mode 1 is a single-select list filled with contact options, and the field to update is
        ' echoed into the page script.
        Dim strHtml As String = objBrowser.Get("ContactSelection.aspx?updateField=hdnContactID&selMode=1")
        Assert.Matches("<option value=""\d+"">", strHtml)
        Assert.Contains("strUpdateField = 'hdnContactID'", strHtml)
        Assert.DoesNotContain("multiple=""multiple""", strHtml)
        ' Mode 2 echoes the roster slot values and the escaped start date into the script, renders
        ' a multiple-select list, and serves no options in the markup.
        strHtml = objBrowser.Get("ContactSelection.aspx?RosterID=5&WeekNum=1&ShiftID=2&DayID=3&StartDate=" & Uri.EscapeDataString("01/08/2030 9:00 AM") & "&selMode=2&updateField=txtStaff")
        Assert.Contains("intRosterID = 5", strHtml)
        Assert.Contains("&WeekNum=1&ShiftID=2&DayID=3", strHtml)
        Assert.Contains("encodeURIComponent('01/08/2030 9:00 AM')", strHtml)
        Assert.Contains("multiple=""multiple""", strHtml)
        Assert.DoesNotContain("<option", strHtml)
    End Sub

End Class
