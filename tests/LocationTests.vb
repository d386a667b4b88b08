Imports System.Text.RegularExpressions

''' <summary>Locations and their shifts: Location, ManageLocation, LocationShift, locationshift.asmx.</summary>
Public Class LocationTests

    ''' <summary>
    ''' Finds the first &lt;input&gt; tag in the last page whose name attribute is exactly strName
    ''' and passes that tag text to Browser.Attribute for its value. Regex.Escape makes characters
    ''' such as "$" in nested control names literal. The closing quote in the pattern stops a short
    ''' name from matching a longer one. The name must be written in double quotes for the tag to be
    ''' found.
    ''' </summary>
    Private Shared Function Field(ByVal objBrowser As Browser, ByVal strName As String) As String
        Return Browser.Attribute(Regex.Match(objBrowser.Html, "<input[^>]*name=""" & Regex.Escape(strName) & """[^>]*>").Value, "value")
    End Function

    ''' <summary>Saves a new location through ManageLocation.aspx and returns the id the page keeps.</summary>
    Private Shared Function NewLocation(ByVal objBrowser As Browser, ByVal strName As String, Optional ByVal strCity As String = "") As Integer
        ' Loading the form first means the Post that follows is sent from ManageLocation.aspx.
        ' hdnSave "1" asks for the save, every new location gets txtMaxLeave 2, and the city is
        ' empty unless given.
        objBrowser.Get("ManageLocation.aspx")
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnSave", "1"}, {"txtLocation", strName}, {"txtCity", strCity}, {"txtMaxLeave", "2"}})
        ' The saved page carries the location's id in hdnLocationID. CInt throws if that field is
        ' empty, so a refused save fails the calling test here rather than later.
        Return CInt(Field(objBrowser, "hdnLocationID"))
    End Function

    ''' <summary>The shift form's fields; times as "9:30 AM", days 1 = Monday .. 7 = Sunday.</summary>
    Private Shared Function Shift(ByVal strStart As String, ByVal strEnd As String, ByVal intMax As Integer, ByVal ParamArray arrDays() As Integer) As Dictionary(Of String, String)
        ' Minimum staff is always 1, the note is always "note" and chkIsCurrent is ticked. Callers
        ' override single entries afterwards, as the update test does with hdnShiftID, txtMinStaff
        ' and txtShiftNotes.
        Dim colFields As New Dictionary(Of String, String) From {{"hdnAdd", "1"}, {"txtMinStaff", "1"}, {"txtMaxStaff", intMax.ToString()}, {"txtShiftNotes", "note"}, {"chkIsCurrent", "on"}}
        For Each objBox In {("tBoxStartTime", strStart), ("tBoxEndTime", strEnd)}
            ' Splitting on both ':' and ' ' turns "9:30 AM" into {"9", "30", "AM"} and "10:05 PM"
            ' into {"10", "05", "PM"}, which fill the hour, minute and AM/PM parts. A time without
            ' its AM/PM part throws IndexOutOfRangeException on arrParts(2).
            Dim arrParts() As String = objBox.Item2.Split(":"c, " "c)
            ' Keys follow the nested name "vdSETime$<box>$<part>", so the start box posts
            ' vdSETime$tBoxStartTime$txtHH, vdSETime$tBoxStartTime$txtMM and
            ' vdSETime$tBoxStartTime$dropAP.
            colFields("vdSETime$" & objBox.Item1 & "$txtHH") = arrParts(0)
            colFields("vdSETime$" & objBox.Item1 & "$txtMM") = arrParts(1)
            colFields("vdSETime$" & objBox.Item1 & "$dropAP") = arrParts(2)
        Next
        ' Days 1 and 3 tick chkWeekday1 and chkWeekday3. An empty day list ticks none, which the
        ' time-box test posts to see the shift refused.
        For Each intDay As Integer In arrDays
            colFields("chkWeekday" & intDay) = "on"
        Next
        Return colFields
    End Function

    ''' <summary>Every row as "id name" in list order, from the page shown on to the last with Next.</summary>
    Private Shared Function Names(ByVal objBrowser As Browser) As List(Of String)
        Dim colNames As New List(Of String)
        Do
            ' Each match is one row. Group 1 is the id inside CmdEditLocation('...'), whose quotes
            ' the page writes as &#39;, and group 2 is the span text of the row's first cell. So
            ' id 17 with name 0Xa yields "17 0Xa".
            For Each objMatch As Match In Regex.Matches(objBrowser.Html, "CmdEditLocation\(&#39;(\d+)&#39;\);""[^>]*>\s*<td><span[^>]*>([^<]*)<")
                colNames.Add(objMatch.Groups(1).Value & " " & objMatch.Groups(2).Value)
            Next
            ' The loop ends only once txtPageNum reaches hdnMaxPages, so the browser is left on
            ' the last page; the paging test reads that page's number as the page count.
            If CInt(Field(objBrowser, "txtPageNum")) >= CInt(Field(objBrowser, "hdnMaxPages")) Then Return colNames
            ' hdnDir "1" with the current number moves one page on, e.g. from 1 to 2, and the next
            ' pass reads that page's rows.
            objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDir", "1"}, {"txtPageNum", Field(objBrowser, "txtPageNum")}})
        Loop
    End Function

    ''' <summary>
    ''' Entries are "id name", so matching the ending " name" finds a row by its name and never by
    ''' its id. FindIndex gives -1 when no row matches, which is why callers also check for &gt;= 0
    ''' before comparing positions.
    ''' </summary>
    Private Shared Function Position(ByVal colNames As List(Of String), ByVal strName As String) As Integer
        Return colNames.FindIndex(Function(s) s.EndsWith(" " & strName))
    End Function

    ''' <summary>
    ''' Always starts from a fresh Location.aspx on page 1, so the sort holds for every page Names
    ''' then walks.
    ''' </summary>
    Private Shared Function Sorted(ByVal objBrowser As Browser, ByVal intSortBy As Integer) As List(Of String)
        objBrowser.Get("Location.aspx")
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnSortBy", intSortBy.ToString()}, {"txtPageNum", "1"}})
        Return Names(objBrowser)
    End Function

    <Fact>
    Public Sub ListIsPagedAndSortingChangesTheOrder()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strTag As String = Tag()
        ' The two names share the tag and differ only in their last letter, so A sorts before B by
        ' name. Their cities, Z... for A and Y... for B, are in the opposite order.
        Dim strA As String = "0" & strTag & "a", strB As String = "0" & strTag & "b"
        Dim intA As Integer = NewLocation(objBrowser, strA, "Z" & strTag)
        NewLocation(objBrowser, strB, "Y" & strTag)
        ' Locations are added until the table holds more than 10 rows, which the test then expects
        ' to fill at least two pages.
        Do While CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSLocation")) <= 10
            NewLocation(objBrowser, "P" & Tag())
        Loop

        objBrowser.Get("Location.aspx")
        Assert.Contains("href=""javascript:CmdSort(-1);""", objBrowser.Html)
        Dim colNames As List(Of String) = Names(objBrowser)
        ' Names has left the browser on the last page, so its number is also the number of pages.
        Dim intLast As Integer = CInt(Field(objBrowser, "txtPageNum"))
        Assert.True(intLast >= 2)
        ' hdnDir "-1" from the last page steps back one, e.g. from 3 to 2.
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDir", "-1"}, {"txtPageNum", intLast.ToString()}})
        Assert.Equal((intLast - 1).ToString(), Field(objBrowser, "txtPageNum"))
        ' A page number that is not a number, such as "x", brings the list back to page 1.
        objBrowser.Post(New Dictionary(Of String, String) From {{"txtPageNum", "x"}})
        Assert.Equal("1", Field(objBrowser, "txtPageNum"))
        Assert.Contains(intA & " " & strA, colNames)
        ' In the default order A is listed before B.
        Assert.True(Position(colNames, strA) < Position(colNames, strB))
        colNames = Sorted(objBrowser, -1)
        ' The >= 0 check matters: a missing B would give -1 and would otherwise pass as coming
        ' first.
        Assert.True(Position(colNames, strB) >= 0 AndAlso Position(colNames, strB) < Position(colNames, strA))
        ' Sort 3 must put B, whose city begins with Y, before A, whose city begins with Z.
        colNames = Sorted(objBrowser, 3)
        Assert.True(Position(colNames, strB) >= 0 AndAlso Position(colNames, strB) < Position(colNames, strA))
    End Sub

    <Fact>
    Public Sub ArchiveHidesNothingFromAdministratorsButMarksTheRow()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strName As String = "0" & Tag() & "c"
        Dim intID As Integer = NewLocation(objBrowser, strName)
        objBrowser.Get("Location.aspx")
        ' Pages forward until the new row's name appears as cell text.
        Do Until objBrowser.Html.Contains(">" & strName & "<")
            objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDir", "1"}, {"txtPageNum", Field(objBrowser, "txtPageNum")}})
        Loop
        ' Posted as a browser would: the boxes ticked already, and this row's.
        Dim colFields As New Dictionary(Of String, String) From {{"hdnArchive", "1"}, {"txtPageNum", Field(objBrowser, "txtPageNum")}}
        ' Browsers post only ticked checkboxes, so every box already ticked is sent again as "on".
        ' A box left out of the post counts as unticked, which the second half of the test uses to
        ' clear the flag.
        For Each objMatch As Match In Regex.Matches(objBrowser.Html, "name=""([^""]*chkArchive)"" checked")
            colFields(objMatch.Groups(1).Value) = "on"
        Next
        ' Group 1 is the name prefix of the hidden id input whose value is this location's id. The
        ' row's checkbox carries the same prefix followed by "chkArchive", so a prefix P yields P
        ' & "chkArchive".
        Dim strRow As String = Regex.Match(objBrowser.Html, "name=""([^""]*)hdnLocationID""[^>]*value=""" & intID & """").Groups(1).Value
        colFields(strRow & "chkArchive") = "on"
        objBrowser.Post(colFields)
        Assert.True(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSLocation WHERE pkLocationID = @p0", intID)))
        ' The archived row is still listed for the administrator, with the background colour in
        ' its tr style, and its box comes back ticked.
        Assert.Matches("<tr[^>]*background-color:#007962[^>]*>\s*<td><span[^>]*>" & strName & "<", objBrowser.Html)
        Assert.Matches("name=""" & Regex.Escape(strRow) & "chkArchive"" checked", objBrowser.Html)

        ' Dropping only this row's box and posting the rest again unticks it. The flag goes back
        ' to false and the row stays listed.
        colFields.Remove(strRow & "chkArchive")
        objBrowser.Post(colFields)
        Assert.False(CBool(Database.Scalar("SELECT Archive FROM tbl_VERSLocation WHERE pkLocationID = @p0", intID)))
        Assert.Contains(">" & strName & "<", objBrowser.Html)
    End Sub

    <Fact>
    Public Sub NewLocationKeepsItsIdAndIsLoadedAndUpdated()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strName As String = "L" & Tag()
        Dim intID As Integer = NewLocation(objBrowser, strName, "Springfield")
        Assert.Equal(strName, CStr(Database.Scalar("SELECT LocationName FROM tbl_VERSLocation WHERE pkLocationID = @p0", intID)))
        ' The save also writes the name into tbl_PublishingList, with the location's id as ItemID.
        Assert.Equal(strName, CStr(Database.Scalar("SELECT ItemName FROM tbl_PublishingList WHERE ItemID = @p0", intID)))

        ' Opening by LocationID fills the form from the stored row and frames the shift list of
        ' the same location.
        objBrowser.Get("ManageLocation.aspx?LocationID=" & intID)
        Assert.Equal(strName, Field(objBrowser, "txtLocation"))
        Assert.Equal("Springfield", Field(objBrowser, "txtCity"))
        Assert.Contains("src=""LocationShift.aspx?LocationID=" & intID & """", objBrowser.Html)
        ' A second save from the loaded form must update the existing row, so hdnLocationID keeps
        ' the same id.
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnSave", "1"}, {"txtLocation", strName & "x"}, {"txtCity", "Shelbyville"}, {"txtMaxLeave", "3"}})
        Assert.Equal(intID.ToString(), Field(objBrowser, "hdnLocationID"))
        ' LIKE name% matches both the old name and the renamed one ending in "x", so a count of 1
        ' shows that no second row was inserted.
        Assert.Equal(1, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSLocation WHERE LocationName LIKE @p0", strName & "%")))
        Assert.Equal("Shelbyville", CStr(Database.Scalar("SELECT City FROM tbl_VERSLocation WHERE pkLocationID = @p0", intID)))
        ' The publishing entry follows the rename.
        Assert.Equal(strName & "x", CStr(Database.Scalar("SELECT ItemName FROM tbl_PublishingList WHERE ItemID = @p0", intID)))
    End Sub

    <Fact>
    Public Sub ShiftIsAddedListedSortedPickedAndUpdated()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intID As Integer = NewLocation(objBrowser, "S" & Tag())
        ' NewLocation left the browser on the saved form, so the shift is posted there: 9:30 AM to
        ' 5:00 PM, at most 3 staff, on Monday (1) and Wednesday (3).
        objBrowser.Post(Shift("9:30 AM", "5:00 PM", 3, 1, 3))
        ' The location is new, so the scalar can only return this shift's id.
        Dim intShiftID As Integer = CInt(Database.Scalar("SELECT pkShiftID FROM tbl_VERSLocationShift WHERE fkLocationID = @p0", intID))

        Dim strList As String = objBrowser.Get("LocationShift.aspx?LocationID=" & intID & "&SortBy=2")
        ' A shift on two days is listed as two rows, each with a cmdRecordClick link carrying the
        ' shift id.
        Assert.Equal(2, Regex.Matches(strList, "cmdRecordClick\(this, " & intShiftID & "\)").Count)
        ' With SortBy 2, the Monday row (start, end, minimum 1, maximum 3) comes before Wednesday;
        ' SortBy -2 reverses that order.
        Assert.Matches("Monday</span></td><td>9:30 AM</td><td>5:00 PM</td><td>1</td><td>3</td>[\s\S]*Wednesday", strList)
        Assert.Matches("Wednesday[\s\S]*Monday", objBrowser.Get("LocationShift.aspx?LocationID=" & intID & "&SortBy=-2"))

        Dim strShift As String = objBrowser.Get("locationshift.asmx/GetLocationShiftByID?ShiftID=" & intShiftID)
        Assert.Contains("<StartTime>9:30 AM</StartTime>", strShift)
        Assert.Contains("<MaxNoOfStaff>3</MaxNoOfStaff>", strShift)
        Assert.Contains("<IsCurrent>True</IsCurrent>", strShift)
        ' GetShiftDays returns one WeekDay element per ticked day, with 1 before 3.
        Assert.Matches("<WeekDay>1</WeekDay>[\s\S]*<WeekDay>3</WeekDay>", objBrowser.Get("locationshift.asmx/GetShiftDays?ShiftID=" & intShiftID))

        objBrowser.Get("ManageLocation.aspx?LocationID=" & intID)
        ' With hdnShiftID set, the post updates the existing shift to 10:05 PM to 6:00 AM, at most
        ' 4 staff, on Friday (5) only.
        Dim colFields As Dictionary(Of String, String) = Shift("10:05 PM", "6:00 AM", 4, 5)
        colFields("hdnShiftID") = intShiftID.ToString()
        ' An empty minimum is stored as 0.
        colFields("txtMinStaff") = ""
        colFields("txtShiftNotes") = "Smith & Jones"
        objBrowser.Post(colFields)
        ' The ampersand in the notes comes back escaped as &amp; in the XML.
        Assert.Contains("<Notes>Smith &amp; Jones</Notes>", objBrowser.Get("locationshift.asmx/GetLocationShiftByID?ShiftID=" & intShiftID))
        Assert.Equal(0, CInt(Database.Scalar("SELECT MinNoOfStaff FROM tbl_VERSLocationShift WHERE pkShiftID = @p0", intShiftID)))
        Assert.Equal(intShiftID, CInt(Database.Scalar("SELECT pkShiftID FROM tbl_VERSLocationShift WHERE fkLocationID = @p0", intID)))
        ' 10:05 PM is stored with hour 22.
        Assert.Equal(22, CInt(Database.Scalar("SELECT DATEPART(hour, StartTime) FROM tbl_VERSLocationShift WHERE pkShiftID = @p0", intShiftID)))
        Assert.Equal(4, CInt(Database.Scalar("SELECT MaxNoOfStaff FROM tbl_VERSLocationShift WHERE pkShiftID = @p0", intShiftID)))
        ' COUNT(*) * 10 + MIN(WeekDay) packs two checks into one number. One day row for Friday
        ' gives 1 * 10 + 5 = 15, while keeping Monday and Wednesday would give 2 * 10 + 1 = 21.
        Assert.Equal(15, CInt(Database.Scalar("SELECT COUNT(*) * 10 + MIN(WeekDay) FROM tbl_VERSDayShift WHERE fkShiftID = @p0", intShiftID)))
    End Sub

    <Fact>
    Public Sub TimeBoxesTakeHoursOneToTwelveAndMinutesUpTo59AndAShiftWithNoDayIsRefused()
        Dim objBrowser As New Browser("Mozilla/5.0")
        objBrowser.LogOn()
        Dim intID As Integer = NewLocation(objBrowser, "V" & Tag())
        ' The alternation accepts the validator's minimum and maximum settings in either order.
        Assert.Matches("tBoxStartTime_rvalHours.minimumvalue = ""1"";[\s\S]*tBoxStartTime_rvalHours.maximumvalue = ""12""|tBoxStartTime_rvalHours.maximumvalue = ""12"";[\s\S]*tBoxStartTime_rvalHours.minimumvalue = ""1""", objBrowser.Html)
        Assert.Matches("tBoxEndTime_rvalMinutes.maximumvalue = ""59""", objBrowser.Html)
        Assert.Contains("<option value=""PM"">PM</option>", objBrowser.Html)

        ' Shift called with no days ticks no weekday. The post is refused: the browser stays on
        ' ManageLocation.aspx and no shift row is stored.
        objBrowser.Post(Shift("8:00 AM", "4:00 PM", 2))
        Assert.Equal("/ManageLocation.aspx", objBrowser.Url.AbsolutePath)
        Assert.Equal(0, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSLocationShift WHERE fkLocationID = @p0", intID)))
    End Sub

    <Fact>
    Public Sub DeletingAShiftsLastDayRemovesTheShift()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intID As Integer = NewLocation(objBrowser, "D" & Tag())
        ' The shift runs on Tuesday (2) and Thursday (4).
        objBrowser.Post(Shift("7:00 AM", "3:00 PM", 2, 2, 4))
        Dim intShiftID As Integer = CInt(Database.Scalar("SELECT pkShiftID FROM tbl_VERSLocationShift WHERE fkLocationID = @p0", intID))
        objBrowser.Get("LocationShift.aspx?LocationID=" & intID)
        ' Deleting one day leaves one listed row, for the other day, and keeps the shift.
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDelete", "1"}, {"hdnShiftID", intShiftID.ToString()}, {"hdnWeekDay", "2"}})
        Assert.Equal(1, Regex.Matches(objBrowser.Html, "cmdRecordClick\(this").Count)
        Assert.Equal(1, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSLocationShift WHERE pkShiftID = @p0", intShiftID)))
        ' Deleting the last day removes the shift row and all of its day rows.
        objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDelete", "1"}, {"hdnShiftID", intShiftID.ToString()}, {"hdnWeekDay", "4"}})
        Assert.DoesNotContain("cmdRecordClick(this", objBrowser.Html)
        Assert.Equal(0, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSLocationShift WHERE pkShiftID = @p0", intShiftID)))
        Assert.Equal(0, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_VERSDayShift WHERE fkShiftID = @p0", intShiftID)))
    End Sub
End Class
