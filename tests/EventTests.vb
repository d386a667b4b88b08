Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>Events calendar, event management and the date picker.</summary>
Public Class EventTests
    ''' <summary>
    ''' The GIF bytes are read once for the class from the repository's src/images folder. They are
    ''' both uploaded as File1 and compared byte for byte with what get_EventImage.aspx serves back.
    ''' </summary>
    Private Shared ReadOnly arrGif As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(Browser.RepositoryRoot, "src", "images", "true1.gif"))

    ''' <summary>
    ''' Appends an eight-character hex tag to the prefix, so that titles made by one run do not
    ''' match rows left by another.
    ''' </summary>
    Private Shared Function Unique(ByVal strPrefix As String) As String
        Return strPrefix & Database.Tag()
    End Function

    ''' <summary>
    ''' The invariant culture keeps the slashes literal, so 5 March 2027 becomes "03/05/2027"
    ''' whatever the machine's culture is.
    ''' </summary>
    Private Shared Function US(ByVal datDate As Date) As String
        Return datDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Adds a category through its page and returns its ID.</summary>
    Private Shared Function NewCategory(ByVal objBrowser As Browser, ByVal strTitle As String) As Integer
        ' The GET loads the category form, so that the next Post sends that page's hidden fields
        ' and posts to its action.
        objBrowser.Get("modules/events/eventcategories.aspx")
        objBrowser.Post(New Dictionary(Of String, String) From {{"txtCategoryName", strTitle}, {"txtCategoryDesc", "about " & strTitle}})
        ' The category's ID is read back from the database, because the page does not return it.
        ' The title is unique per run, and MAX picks the newest row if the title ever repeats.
        Return CInt(Database.Scalar("SELECT MAX(CategoryID) FROM tbl_EventCategory WHERE CategoryTitle = @p0", strTitle))
    End Function

    ''' <summary>The event editor's fields for an event of the category, published to its site.</summary>
    Private Shared Function EventFields(ByVal strTitle As String, ByVal intCategoryID As Integer, ByVal datStart As Date, ByVal datEnd As Date) As Dictionary(Of String, String)
        ' The category ID is also sent as hdnSiteID. The editor test then expects
        ' tbl_EventPublish.ItemID to equal that category ID.
        Return New Dictionary(Of String, String) From {{"txtEventTitle", strTitle}, {"selCategory", intCategoryID.ToString}, {"txtSDate", US(datStart)}, {"txtEDate", US(datEnd)},
            {"txtLocation", "Hall"}, {"txtEventDetails", "Details of " & strTitle}, {"chkPublish", "on"}, {"hdnSiteID", intCategoryID.ToString}}
    End Function

    ''' <summary>Saves a new event through the editor (with the GIF when blnImage) and returns its ID.</summary>
    Private Shared Function NewEvent(ByVal objBrowser As Browser, ByVal colFields As Dictionary(Of String, String), Optional ByVal blnImage As Boolean = False) As Integer
        objBrowser.Get("modules/events/EventsManager.aspx")
        ' Without an image the plain form post is used. With an image, Upload posts multipart
        ' data, and it leaves objBrowser.Html on the editor page rather than on the result.
        Dim strHtml As String = If(blnImage, Upload(objBrowser, colFields), objBrowser.Post(colFields))
        ' The new ID is read from the hdnEventID input of the page returned after saving. CInt
        ' throws if that input is missing, because Attribute then returns an empty string.
        Return CInt(Browser.Attribute(Regex.Match(strHtml, "<input[^>]*id=""hdnEventID""[^>]*>").Value, "value"))
    End Function

    ''' <summary>Posts the current page's form as multipart/form-data with the GIF as File1.</summary>
    Private Shared Function Upload(ByVal objBrowser As Browser, ByVal colFields As Dictionary(Of String, String)) As String
        Dim objContent As New MultipartFormDataContent()
        ' Unlike Browser.Post, this pattern is case-sensitive. Hidden fields that colFields also
        ' names are skipped, so each name goes out once with the caller's value.
        For Each objInput As Match In Regex.Matches(objBrowser.Html, "<input[^>]*type=""hidden""[^>]*>")
            Dim strName As String = Browser.Attribute(objInput.Value, "name")
            ' The part names are quoted by hand, so the Content-Disposition header carries
            ' name="..." as a form parser expects.
            If Not colFields.ContainsKey(strName) Then objContent.Add(New StringContent(Browser.Attribute(objInput.Value, "value")), """" & strName & """")
        Next
        For Each objField As KeyValuePair(Of String, String) In colFields
            objContent.Add(New StringContent(objField.Value), """" & objField.Key & """")
        Next
        Dim objFile As New ByteArrayContent(arrGif)
        objFile.Headers.ContentType = New Headers.MediaTypeHeaderValue("image/gif")
        ' The file name pic.gif is what the tests later find stored in EventFile1.
        objContent.Add(objFile, """File1""", """pic.gif""")
        ' Posts to the current page's URL instead of the form action. The response bypasses
        ' Browser.Read, so Browser.Url and Browser.Html keep their values from before the upload.
        Return objBrowser.objClient.PostAsync(objBrowser.Url, objContent).Result.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function MonthShown(ByVal strHtml As String) As String
        ' Returns the "Mon yyyy" heading, such as "Mar 2027", or an empty string when the heading
        ' is absent.
        Return Regex.Match(strHtml, "<span class=""heading3"" style=""color:#007962"">(\w+ \d{4})</span>").Groups(1).Value
    End Function

    ''' <summary>Posts the calendar's search fields with the category ticked: Search pressed, or else colPost on the current page.</summary>
    Private Shared Function Search(ByVal objBrowser As Browser, ByVal strKeyWords As String, ByVal intCategoryID As Integer, Optional ByVal colPost As Dictionary(Of String, String) = Nothing) As String
        If colPost Is Nothing Then
            objBrowser.Get("EventCalendar.aspx")
            ' With no colPost, a fresh calendar page is loaded and the Search button is sent as
            ' pressed.
            colPost = New Dictionary(Of String, String) From {{"ucCalendar$btnSearch", "Search"}}
        End If
        colPost("ucCalendar$txtKeyWords") = strKeyWords
        colPost("ucCalendar$lstUsing") = "1"
        ' Each category's hidden input hdnNewsCat_n holds its ID, and n names the matching
        ' checkbox chkNewsCat_n. If no hidden input carries the ID, as with ID 0, nothing is
        ' ticked.
        Dim objBox As Match = Regex.Match(objBrowser.Html, "name=""ucCalendar\$hdnNewsCat_(\d+)"" [^>]*value=""" & intCategoryID & """")
        If objBox.Success Then colPost("ucCalendar$chkNewsCat_" & objBox.Groups(1).Value) = "on"
        Return objBrowser.Post(colPost)
    End Function

    <Fact>
    Public Sub CalendarShowsTheMonthsEventsAndMovesAcrossAYearEnd()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        ' Day 28 exists in every month, so this date can always be built.
        Dim datDay As New Date(Date.Today.Year, Date.Today.Month, 28)
        Dim intCategoryID As Integer = NewCategory(objBrowser, Unique("cat")), strTag As String = Database.Tag()
        Dim intEventID As Integer = NewEvent(objBrowser, EventFields(Unique("cal"), intCategoryID, datDay, datDay))
        ' The event without chkPublish is expected to stay off the calendar. An unticked checkbox
        ' is simply absent from a browser's post.
        Dim colFields As Dictionary(Of String, String) = EventFields(Unique("hidden"), intCategoryID, datDay.AddDays(-1), datDay.AddDays(-1))
        colFields.Remove("chkPublish")
        Dim intHiddenID As Integer = NewEvent(objBrowser, colFields), intNamedID As Integer = NewEvent(objBrowser, EventFields(Unique("named"), intCategoryID, datDay.AddDays(-1), datDay.AddDays(-1)))
        Database.Scalar("UPDATE tbl_EventCalendar SET EventTitle = @p0 WHERE EventID = @p1", "Smith, Jones & <Co> " & strTag, intNamedID)
        Dim strHtml As String = objBrowser.Get("EventCalendar.aspx")
        Assert.Contains("CmdViewEvent(" & intEventID & ");", strHtml)
        ' The comma must appear as &#44; and the other characters HTML-encoded. A <br> may or may
        ' not come before the title.
        Assert.Matches("CmdViewEvent\(" & intNamedID & "\);"">(<br>)?Smith&#44; Jones &amp; &lt;Co&gt; " & strTag & "<br>", strHtml)
        Assert.DoesNotContain("CmdViewEvent(" & intHiddenID & ");", strHtml)
        ' The day link's date has no leading zeros, for example 2027/3/28, and is wrapped in
        ' encoded apostrophes.
        Assert.Contains("CmdShowEvents(&#39;" & datDay.ToString("yyyy/M/d", CultureInfo.InvariantCulture) & "&#39;);", strHtml)
        Assert.Contains("href=""javascript:CmdRecordEvent();""", strHtml)
        Assert.Equal(datDay.ToString("MMM yyyy", CultureInfo.InvariantCulture), MonthShown(strHtml))
        ' Each post sends hdnMonthDir=1 with the current page's hidden fields and moves one month
        ' on. This reaches December within eleven posts.
        Do Until MonthShown(strHtml).StartsWith("Dec")
            strHtml = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnMonthDir", "1"}})
        Loop
        ' Substring(4) skips "Dec ", so "Dec 2027" gives 2027.
        Dim intYear As Integer = CInt(MonthShown(strHtml).Substring(4))
        ' Moving forward from December must roll over to January of the next year. Moving back
        ' from there must return to December of the first year.
        Assert.Equal("Jan " & (intYear + 1), MonthShown(objBrowser.Post(New Dictionary(Of String, String) From {{"hdnMonthDir", "1"}})))
        Assert.Equal("Dec " & intYear, MonthShown(objBrowser.Post(New Dictionary(Of String, String) From {{"hdnMonthDir", "-1"}})))
        ' This cleanup runs only when every assertion above passed, because a failed Assert
        ' throws.
        Database.Scalar("DELETE FROM tbl_EventCalendar WHERE EventID IN (@p0, @p1, @p2)", intEventID, intHiddenID, intNamedID)
    End Sub

    <Fact>
    Public Sub SearchListsPublishedEventsOfTheTickedCategorySortedAndLeavesUnpublishedOnesOut()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strWord As String = Unique("kw"), intCategoryID As Integer = NewCategory(objBrowser, Unique("cat"))
        NewEvent(objBrowser, EventFields("A " & strWord, intCategoryID, Date.Today, Date.Today))
        NewEvent(objBrowser, EventFields("B " & strWord, intCategoryID, Date.Today, Date.Today))
        Dim colHidden As Dictionary(Of String, String) = EventFields("C " & strWord, intCategoryID, Date.Today, Date.Today)
        colHidden.Remove("chkPublish")
        NewEvent(objBrowser, colHidden)
        Dim strHtml As String = Search(objBrowser, strWord, intCategoryID)
        Assert.Matches("A " & strWord & "(.|\n)*B " & strWord, strHtml)
        Assert.DoesNotContain("C " & strWord, strHtml)
        ' Takes the field name that the sort link for column 2 sends, whether that link currently
        ' offers 2 or -2.
        Dim strSortField As String = Regex.Match(strHtml, "CmdSortValue\('-?2', '([^']*)'\)").Groups(1).Value
        ' An apostrophe is appended to every quoted occurrence of the sort field's name in the
        ' held page. The next post then sends that altered name from the page's form.
        objBrowser.Html = objBrowser.Html.Replace("""" & strSortField & """", """" & strSortField & "'""")
        ' A colPost is passed, so Search posts on the held, altered page instead of reloading it.
        ' The sort value -2 is sent under the name that ends in an apostrophe.
        strHtml = Search(objBrowser, strWord, intCategoryID, New Dictionary(Of String, String) From {{"ucCalendar$hdnCSort", "1"}, {strSortField & "'", "-2"}})
        Assert.Matches("B " & strWord & "(.|\n)*A " & strWord, strHtml)
        Assert.Contains("CmdSortValue('2', '" & strSortField & "\u0027')", strHtml)
    End Sub

    <Fact>
    Public Sub SearchWithNoCategoryTickedAsksForOne()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        ' Category 0 matches no hidden hdnNewsCat input, so no box is ticked and the page must ask
        ' for a category.
        Assert.Contains("PLEASE SELECT A CATEGORY BEFORE SEARCHING.", Search(objBrowser, "anything", 0))
    End Sub

    <Fact>
    Public Sub SelectAllAndClearAllTickTheCategoriesAndShowTheMonthAgain()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        NewCategory(objBrowser, Unique("cat"))
        objBrowser.Get("EventCalendar.aspx")
        Dim strHtml As String = objBrowser.Post(New Dictionary(Of String, String) From {{"ucCalendar$btnSelectAll", "Select all"}})
        ' Every category checkbox on the page must carry "checked" after Select all.
        Assert.All(Regex.Matches(strHtml, "<input[^>]*chkNewsCat_[^>]*>"), Sub(m) Assert.Contains("checked", m.Value))
        Assert.Equal(Date.Today.ToString("MMM yyyy", CultureInfo.InvariantCulture), MonthShown(strHtml))
        ' The next-month link must show ">>". Only one Monday column heading is expected, meaning
        ' a single month grid is shown.
        Assert.Matches("id=""ucCalendar_lblNext""[^>]*>>>", strHtml)
        Assert.Single(Regex.Matches(strHtml, ">Mon(day)?</span>"))
        strHtml = objBrowser.Post(New Dictionary(Of String, String) From {{"ucCalendar$btnClearAll", "Clear all"}})
        Assert.All(Regex.Matches(strHtml, "<input[^>]*chkNewsCat_[^>]*>"), Sub(m) Assert.DoesNotContain("checked", m.Value))
        Assert.Equal(Date.Today.ToString("MMM yyyy", CultureInfo.InvariantCulture), MonthShown(strHtml))
    End Sub

    <Fact>
    Public Sub EventsListIsPagedSortedAndDeletesTheTickedRows()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intCategoryID As Integer = NewCategory(objBrowser, Unique("cat"))
        ' The list opens on the events of this month.
        Do While CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_EventCalendar WHERE EventStartDate <= @p0 AND EventEndDate >= @p0", Date.Today)) < 10
            ' The count covers every event that spans today, whatever run or category made it. The
            ' test relies on at least ten such events coming before the 1990-started event once
            ' the list is sorted by -4.
            NewEvent(objBrowser, EventFields(Unique("list"), intCategoryID, Date.Today, Date.Today))
        Loop
        ' This event starts in 1990 but ends today, so it is still among this month's events. The
        ' checks below expect it absent from the first sorted page and present on the last.
        Dim intEventID As Integer = NewEvent(objBrowser, EventFields(Unique("list"), intCategoryID, New Date(1990, 1, 1), Date.Today))
        Dim strRow As String = "cmdEditEvents(&#39;" & intEventID & "&#39;"
        Dim strHtml As String = objBrowser.Get("modules/events/events.aspx")
        Assert.Contains(strRow, strHtml)
        Assert.Contains("cmdViewEvents(&#39;" & intEventID & "&#39;);", strHtml)
        strHtml = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnSortBy", "-4"}, {"txtPageNum", "1"}})
        Assert.DoesNotContain(strRow, strHtml)
        ' hdnMaxPages holds the number of the last page. That number is posted as txtPageNum to
        ' reach the last page.
        Dim strLast As String = Browser.Attribute(Regex.Match(strHtml, "<input[^>]*id=""hdnMaxPages""[^>]*>").Value, "value")
        strHtml = objBrowser.Post(New Dictionary(Of String, String) From {{"txtPageNum", strLast}})
        Assert.Contains(strRow, strHtml)
        ' The lazy match stops at the first chkDelete name after the event's edit link, which is
        ' that row's checkbox. Group 2 is used because group 1 is the (.|\n) repetition.
        Dim strBox As String = Regex.Match(strHtml, Regex.Escape(strRow) & "(.|\n)*?name=""([^""]*chkDelete)""").Groups(2).Value
        Assert.DoesNotContain(strRow, objBrowser.Post(New Dictionary(Of String, String) From {{strBox, "on"}, {"hdnDelete", "1"}, {"txtPageNum", strLast}}))
        ' Browser.Read takes the URL from the final request, so after any redirect this is the
        ' page where the delete post ended.
        Assert.EndsWith("/events.aspx", objBrowser.Url.AbsolutePath)
        Assert.Null(Database.Scalar("SELECT EventID FROM tbl_EventCalendar WHERE EventID = @p0", intEventID))

        Dim intOtherID As Integer = NewEvent(objBrowser, EventFields(Unique("list"), intCategoryID, Date.Today, Date.Today)), strTitle As String = "Smith & <Jones> " & Database.Tag()
        Database.Scalar("UPDATE tbl_EventCalendar SET UserName = 'someone else', EventTitle = @p0 WHERE EventID = @p1", strTitle, intOtherID)
        strHtml = objBrowser.Get("modules/events/events.aspx")
        Assert.Contains(">" & Net.WebUtility.HtmlEncode(strTitle) & "<", strHtml)
        strBox = Regex.Match(strHtml, "cmdEditEvents\(&#39;" & intOtherID & "&#39;(.|\n)*?name=""([^""]*chkDelete)""").Groups(2).Value
        objBrowser.Post(New Dictionary(Of String, String) From {{strBox, "on"}, {"hdnDelete", "1"}})
        Assert.Equal(intOtherID, CInt(Database.Scalar("SELECT EventID FROM tbl_EventCalendar WHERE EventID = @p0", intOtherID)))
        Database.Scalar("DELETE FROM tbl_EventCalendar WHERE EventID = @p0", intOtherID)
    End Sub

    <Fact>
    Public Sub EventsListSearchShowsTheEventsOfTheDayCategoryAndWords()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intCategoryID As Integer = NewCategory(objBrowser, Unique("cat")), strWord As String = Unique("kw")
        Dim intEventID As Integer = NewEvent(objBrowser, EventFields("A " & strWord, intCategoryID, New Date(2027, 8, 10), New Date(2027, 8, 10)))
        Dim intOtherID As Integer = NewEvent(objBrowser, EventFields(Unique("other"), intCategoryID, New Date(2027, 8, 10), New Date(2027, 8, 10)))
        objBrowser.Get("modules/events/events.aspx")
        ' The search's day, month, year, category and keywords go in hidden fields. A date in
        ' August 2027 keeps other runs' current events out of the result.
        Dim strHtml As String = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnSearchForm", "1"}, {"hdnSDay", "10"}, {"hdnSMonth", "8"}, {"hdnSYear", "2027"}, {"hdnSCategory", intCategoryID.ToString}, {"hdnSKeywords", strWord}, {"txtPageNum", "1"}})
        Assert.Contains("cmdEditEvents(&#39;" & intEventID & "&#39;", strHtml)
        Assert.DoesNotContain("cmdEditEvents(&#39;" & intOtherID & "&#39;", strHtml)
        ' Paging keeps the search.
        Assert.DoesNotContain("cmdEditEvents(&#39;" & intOtherID & "&#39;", objBrowser.Post(New Dictionary(Of String, String) From {{"txtPageNum", "1"}}))
    End Sub

    <Fact>
    Public Sub EditorInsertsThenEditsAnEventAndItsImageComesBackByteForByte()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intCategoryID As Integer = NewCategory(objBrowser, Unique("cat")), strTitle As String = Unique("ed")
        Dim colFields As Dictionary(Of String, String) = EventFields(strTitle, intCategoryID, New Date(2027, 3, 5), New Date(2027, 3, 7))
        colFields("chkNonWorking") = "on"
        Dim intEventID As Integer = NewEvent(objBrowser, colFields, True)
        Assert.Equal("pic.gif", CStr(Database.Scalar("SELECT EventFile1 FROM tbl_EventCalendar WHERE EventID = @p0 AND EventPublish = 1 AND NonWorkingEvent = 1 AND CategoryID = @p1", intEventID, intCategoryID)))
        ' This row exists because EventFields sent the category ID as hdnSiteID.
        Assert.Equal(intCategoryID, CInt(Database.Scalar("SELECT ItemID FROM tbl_EventPublish WHERE EventID = @p0", intEventID)))
        Dim objResponse As HttpResponseMessage = objBrowser.objClient.GetAsync("get_EventImage.aspx?EventID=" & intEventID).Result
        Assert.Equal(arrGif, objResponse.Content.ReadAsByteArrayAsync().Result)

        Dim strHtml As String = objBrowser.Get("modules/events/EventsManager.aspx?EventID=" & intEventID)
        Assert.Contains("cmdOpenImage('" & intEventID & "');", strHtml)
        ' The editor must show the stored start date back in the MM/dd/yyyy form it was entered
        ' in.
        Assert.Contains("value=""03/05/2027""", strHtml)
        colFields.Remove("chkPublish")
        colFields.Remove("chkNonWorking")
        colFields("txtEventTitle") = strTitle & "x"
        objBrowser.Post(colFields)
        Assert.Equal(intCategoryID.ToString, Browser.Attribute(Regex.Match(objBrowser.Html, "<input[^>]*id=""hdnSiteID""[^>]*>").Value, "value"))
        ' An ampersand and angle brackets in the file name check that the image link text is
        ' HTML-encoded.
        Database.Scalar("UPDATE tbl_EventCalendar SET EventFile1 = 'Smith & <Jones>.gif' WHERE EventID = @p0", intEventID)
        Assert.Contains(">Smith &amp; &lt;Jones&gt;.gif</a>", objBrowser.Get("modules/events/EventsManager.aspx?EventID=" & intEventID))
        Assert.Equal(intEventID, CInt(Database.Scalar("SELECT EventID FROM tbl_EventCalendar WHERE EventTitle = @p0 AND EventPublish = 0 AND NonWorkingEvent = 0", strTitle & "x")))
        ' strAction=Delete must remove the image. The image link disappears and EventFile1 becomes
        ' NULL.
        Assert.DoesNotContain("cmdOpenImage('", objBrowser.Get("modules/events/EventsManager.aspx?EventID=" & intEventID & "&strAction=Delete"))
        Assert.Equal(DBNull.Value, Database.Scalar("SELECT EventFile1 FROM tbl_EventCalendar WHERE EventID = @p0", intEventID))
    End Sub

    <Fact>
    Public Sub EventsViewShowsOneEventWithItsImage()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strTitle As String = Unique("view")
        Dim intEventID As Integer = NewEvent(objBrowser, EventFields(strTitle, NewCategory(objBrowser, Unique("cat")), New Date(2027, 4, 1), New Date(2027, 5, 2)), True)
        Dim strHtml As String = objBrowser.Get("EventsView.aspx?EventID=" & intEventID)
        Assert.Contains(strTitle, strHtml)
        ' An event from 1 April to 2 May is expected to show both the month range and both dates.
        Assert.Contains("April - May", strHtml)
        Assert.Contains("04/01/2027 - 05/02/2027", strHtml)
        Assert.Contains("src=""get_EventImage.aspx?EventID=" & intEventID & """", strHtml)
        Dim objResponse As HttpResponseMessage = objBrowser.objClient.GetAsync("get_EventImage.aspx?EventID=" & intEventID).Result
        Assert.Equal("image/gif", objResponse.Content.Headers.ContentType.MediaType)
    End Sub

    <Fact>
    Public Sub RecordedEventIsStoredUnpublishedAndSendsOneMailButNotWithTheEndBeforeTheStart()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim intCategoryID As Integer = NewCategory(objBrowser, Unique("cat")), strTitle As String = Unique("rec")
        Dim colFields As New Dictionary(Of String, String) From {{"txtTitle", strTitle}, {"selCategory", intCategoryID.ToString}, {"txtSDate", "06/02/2027"}, {"txtEDate", "06/01/2027"}, {"txtDetails", "Told by a visitor"}, {"txtURL", "http://"}}
        objBrowser.Get("RecordEvent.aspx")
        Assert.Contains("Event start date, must occur before the end date.", objBrowser.Post(colFields))
        ' The refused post must not store any row with this title.
        Assert.Null(Database.Scalar("SELECT EventID FROM tbl_EventCalendar WHERE EventTitle = @p0", strTitle))

        Dim colMail As New List(Of String)
        ' The listener starts before the valid post, so that the mail the site sends can connect
        ' to port 2525 on loopback. Asserting a single message means exactly one connection
        ' delivers one DATA block.
        Dim objListener As New TcpListener(Net.IPAddress.Loopback, 2525)
        objListener.Start()
        Dim objServer As Task = Task.Run(Sub() ReceiveMail(objListener, colMail))
        colFields("txtEDate") = "06/03/2027"
        objBrowser.Get("RecordEvent.aspx")
        Assert.Contains("alert('Event recorded successfully.", Upload(objBrowser, colFields))
        ' Stopping the listener makes the pending AcceptTcpClient throw, and the empty Catch in
        ' ReceiveMail then ends the task. The wait is capped at five seconds.
        objListener.Stop()
        objServer.Wait(5000)
        Assert.Single(colMail)
        Assert.Contains("Subject: New Event Posted", colMail(0))
        ' The recorded event must be unpublished and hold the uploaded file's name. CInt throws if
        ' no such row exists.
        Dim intEventID As Integer = CInt(Database.Scalar("SELECT EventID FROM tbl_EventCalendar WHERE EventTitle = @p0 AND EventPublish = 0 AND EventFile1 = 'pic.gif'", strTitle))
        Assert.Equal(arrGif, objBrowser.objClient.GetAsync("get_EventImage.aspx?EventID=" & intEventID).Result.Content.ReadAsByteArrayAsync().Result)
    End Sub

    ''' <summary>A minimal SMTP server: takes every message sent to it until the listener stops.</summary>
    Private Shared Sub ReceiveMail(ByVal objListener As TcpListener, ByVal colMail As List(Of String))
        Try
            Do
                ' One connection is served at a time, and the outer Do then accepts the next. The
                ' Using block closes the client and its reader and writer after each session.
                Using objClient As TcpClient = objListener.AcceptTcpClient(), objReader As New IO.StreamReader(objClient.GetStream()), objWriter As New IO.StreamWriter(objClient.GetStream())
                    objWriter.AutoFlush = True
                    ' Sends the server greeting before reading any command, which an SMTP client
                    ' waits for.
                    objWriter.Write("220 localhost" & vbCrLf)
                    Dim strLine As String = objReader.ReadLine()
                    ' A session ends on QUIT, or when ReadLine returns Nothing because the client
                    ' closed the connection.
                    Do Until strLine Is Nothing OrElse strLine.ToUpper().StartsWith("QUIT")
                        ' After 354, every line up to a lone "." is message text. Only the 250
                        ' after it confirms the message.
                        If strLine.ToUpper().StartsWith("DATA") Then
                            objWriter.Write("354 go on" & vbCrLf)
                            Dim strMessage As String = "", strData As String = objReader.ReadLine()
                            Do Until strData = "."
                                strMessage &= strData & vbLf
                                strData = objReader.ReadLine()
                            Loop
                            colMail.Add(strMessage)
                        End If
                        ' Every command other than QUIT, and the end of each DATA block, gets the
                        ' same 250 reply.
                        objWriter.Write("250 ok" & vbCrLf)
                        strLine = objReader.ReadLine()
                    Loop
                    ' The 221 farewell is sent only when the loop ended on QUIT rather than on a
                    ' closed connection.
                    If strLine IsNot Nothing Then objWriter.Write("221 bye" & vbCrLf)
                End Using
            Loop
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub CategoryIsAddedWithItsPublishingRowRenamedAndDeleted()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strTitle As String = Unique("cat")
        Dim intCategoryID As Integer = NewCategory(objBrowser, strTitle)
        ' The add post must end on EventCategories.aspx. EndsWith compares case-sensitively, so
        ' the capital letters must match.
        Assert.EndsWith("/EventCategories.aspx", objBrowser.Url.AbsolutePath)
        ' Adding a category is expected to create exactly one tbl_PublishingList row for it.
        Assert.Equal(1, CInt(Database.Scalar("SELECT COUNT(*) FROM tbl_PublishingList WHERE ItemID = @p0", intCategoryID)))
        Assert.Contains("eventcategories.aspx?CategoryID=" & intCategoryID & """>" & strTitle & "<", objBrowser.Html)
        ' With CategoryID in the query, the form is in update mode and offers "Update >>".
        Assert.Contains("Update >>", objBrowser.Get("modules/events/eventcategories.aspx?CategoryID=" & intCategoryID))
        ' The post goes to the form loaded with CategoryID, so the category is renamed rather than
        ' added again.
        objBrowser.Post(New Dictionary(Of String, String) From {{"txtCategoryName", strTitle & "x"}, {"txtCategoryDesc", "renamed"}})
        Assert.Contains(">" & strTitle & "x<", objBrowser.Html)
        objBrowser.Get("modules/events/eventcategories.aspx?CategoryID=" & intCategoryID)
        ' The delete must remove the category from the list. The title is also a prefix of the
        ' renamed title, so neither name may remain.
        Assert.DoesNotContain(strTitle, objBrowser.Post(New Dictionary(Of String, String) From {{"hdnDelete", "1"}}))
        Assert.Null(Database.Scalar("SELECT CategoryID FROM tbl_EventCategory WHERE CategoryID = @p0", intCategoryID))
    End Sub

    <Fact>
    Public Sub ListEventsShowsTheEventsOfOneDay()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strTitle As String = Unique("day")
        Dim intEventID As Integer = NewEvent(objBrowser, EventFields(strTitle, NewCategory(objBrowser, Unique("cat")), New Date(2027, 8, 9), New Date(2027, 8, 11)))
        Database.Scalar("UPDATE tbl_EventCalendar SET EventTitle = @p0 WHERE EventID = @p1", strTitle & " & <Co>", intEventID)
        ' TDate takes the yyyy/M/d form. An event running from 9 to 11 August must appear on the
        ' 10th and be gone on the 12th.
        Dim strHtml As String = objBrowser.Get("ListEvents.aspx?TDate=2027/8/10")
        Assert.Contains("Tuesday, August 10, 2027", strHtml)
        Assert.Contains(">" & strTitle & " &amp; &lt;Co&gt;<", strHtml)
        Assert.Contains("CmdViewEvent(&#39;" & intEventID & "&#39;)", strHtml)
        Assert.DoesNotContain(strTitle, objBrowser.Get("ListEvents.aspx?TDate=2027/8/12"))
    End Sub

    <Fact>
    Public Sub DatePickerFramesTheCalendarAtTheFieldsDateAndTime()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        ' ModalCal must re-encode currdate into the frame's src. It must use lowercase %2f and
        ' %3a, a + for each space, and &amp; between the parameters.
        Assert.Contains("src=""calendar.aspx?currdate=03%2f05%2f2024+10%3a15+AM&amp;field=txtSDate&amp;calmode=0""", objBrowser.Get("ModalCal.aspx?currdate=03/05/2024%2010:15%20AM&field=txtSDate&calmode=0"))
        Dim strHtml As String = objBrowser.Get("calendar.aspx?currdate=03%2f05%2f2024+10%3a15+AM&field=txtSDate&calmode=0")
        ' calendar.aspx must write the field name, date and time parsed from currdate into its
        ' script variables.
        Assert.Contains("var strField = 'txtSDate', intRegion = 1;", strHtml)
        Assert.Contains("var intDay = 5, intMonth = 3, intYear = 2024;", strHtml)
        Assert.Contains("var intHour = 10, intMinute = 15, intPM = 0;", strHtml)
        ' A time without AM or PM must still give hour 10, minute 15 and intPM 0.
        Assert.Contains("var intHour = 10, intMinute = 15, intPM = 0;", objBrowser.Get("calendar.aspx?currdate=03%2f05%2f2024+10%3a15&field=txtSDate&calmode=0"))
        Assert.Contains("id=""settime""", strHtml)
        ' With calmode 1 and an empty currdate, the time-setting control must be left out.
        Assert.DoesNotContain("id=""settime""", objBrowser.Get("calendar.aspx?currdate=&field=txtSDate&calmode=1"))
        ' Both the editor and the record page must open the date picker for their date fields.
        Assert.Contains("cmdOpenCalendar('txtEDate', 1);", objBrowser.Get("modules/events/EventsManager.aspx"))
        Assert.Contains("cmdOpenCalendar('txtSDate', 1);", objBrowser.Get("RecordEvent.aspx"))
    End Sub
End Class
