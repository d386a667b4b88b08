Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The side menu, user administration, error capture and reports.</summary>
Public Class UserAndErrorTests

    ''' <summary>
    ''' Loads the details page first so that Post submits that page's own form; a user ID of "0"
    ''' opens a blank form and saving it inserts a new user. The response HTML of the post is
    ''' returned.
    ''' </summary>
    Private Shared Function Save(ByVal objBrowser As Browser, ByVal strUserID As String, ByVal colFields As Dictionary(Of String, String)) As String
        objBrowser.Get("manage_user_details.aspx?userid=" & strUserID)
        Return objBrowser.Post(colFields)
    End Function

    ''' <summary>Removes a user as UserMain's Remove button does: a post of the list's own form.</summary>
    Private Shared Function Remove(ByVal objBrowser As Browser, ByVal intUserID As Integer) As String
        ' The GET is needed because Post submits the form of the last loaded page.
        objBrowser.Get("user_list.aspx")
        Return objBrowser.Post(New Dictionary(Of String, String) From {{"del", "1"}, {"userid", intUserID.ToString}})
    End Function

    ''' <summary>
    ''' Returns Object rather than Integer so callers can assert Nothing when no row has that
    ''' username.
    ''' </summary>
    Private Shared Function UserID(ByVal strUsername As String) As Object
        Return Database.Scalar("SELECT UserID FROM tbl_VERSUsers WHERE Username = @p0", strUsername)
    End Function

    <Fact>
    Public Sub ContentsHidesLocationsAndReportsFromAnOrdinaryUser()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        ' The default logon sees the location button, so the later absence for the new user is
        ' down to the user's own settings.
        Assert.Contains("id=""trLocationButton""", objBrowser.Get("Contents.aspx"))
        ' Tag makes the username unique, so repeated runs do not collide on existing rows.
        Dim strName As String = "menu" & Database.Tag()
        Database.Scalar("INSERT INTO tbl_VERSUsers (Username, Password, UserType, FirstName, LastName, LogonStatus, CanRunReports) VALUES (@p0, 'pw', 3, 'M', 'U', 1, 0)", strName)
        ' A fresh Browser drops the first session, so the second logon does not reuse the default
        ' logon's state.
        objBrowser = New Browser()
        objBrowser.LogOn(strName, "pw")
        Dim strHtml As String = objBrowser.Get("Contents.aspx")
        Assert.DoesNotContain("trLocationButton", strHtml)
        Assert.DoesNotContain("trReportButton", strHtml)
        Assert.Contains("id=""trRosterButton""", strHtml)
    End Sub

    <Fact>
    Public Sub UserIsInsertedUpdatedWithAndWithoutPasswordListedAndRemoved()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strName As String = "u" & Database.Tag()
        Dim colFields As New Dictionary(Of String, String) From {{"txtUsername", strName}, {"txtPassword", "first"}, {"txtFirstName", "Zoë Ångström"}, {"txtLastName", "Zed" & strName}, {"txtPage", "555-0100"}, {"lstTitle", "Ms"}, {"lstUserType", "3"}, {"cbLog", "on"}, {"txtSignature", "<b>Ann</b>"}}
        Save(objBrowser, "0", colFields)
        ' A successful save navigates to close.htm, which shows the insert went through rather
        ' than redisplaying the form.
        Assert.EndsWith("/close.htm", objBrowser.Url.AbsolutePath)
        Dim intUserID As Integer = CInt(UserID(strName))
        ' The signature is stored exactly as typed, markup included, and the first name keeps its
        ' non-ASCII letters.
        Assert.Equal("<b>Ann</b>", CStr(Database.Scalar("SELECT Signature FROM tbl_VERSUsers WHERE UserID = @p0", intUserID)))
        Assert.Equal("Zoë Ångström", CStr(Database.Scalar("SELECT FirstName FROM tbl_VERSUsers WHERE UserID = @p0", intUserID)))
        Assert.Contains("value=""555-0100""", objBrowser.Get("manage_user_details.aspx?userid=" & intUserID))

        colFields("txtPassword") = "second"
        colFields("txtFirstName") = "Anna & <Jo> O\Brien"
        ' Without pwdupdate the changed txtPassword is ignored, so the stored password stays
        ' "first" while other fields are updated.
        Save(objBrowser, intUserID.ToString, colFields)
        Assert.Equal("first", CStr(Database.Scalar("SELECT Password FROM tbl_VERSUsers WHERE UserID = @p0", intUserID)))
        Assert.Equal("Anna & <Jo> O\Brien", CStr(Database.Scalar("SELECT FirstName FROM tbl_VERSUsers WHERE UserID = @p0", intUserID)))
        colFields("pwdupdate") = "1"
        Save(objBrowser, intUserID.ToString, colFields)
        Assert.Equal("second", CStr(Database.Scalar("SELECT Password FROM tbl_VERSUsers WHERE UserID = @p0", intUserID)))

        Dim strHtml As String = objBrowser.Get("user_list.aspx")
        ' The list shows "LastName, FirstName" HTML-encoded, e.g. "&" becomes "&amp;" and "<"
        ' becomes "&lt;".
        Assert.Contains("Zed" & strName & ", Anna &amp; &lt;Jo&gt; O\Brien", strHtml)
        Assert.Contains("cmdSelect(this, '" & intUserID & "', 'Zed" & strName & ", Anna ", Net.WebUtility.HtmlDecode(strHtml))
        Assert.Contains(" \u003cJo\u003e O\\Brien');", Net.WebUtility.HtmlDecode(strHtml))
        ' A plain GET carrying del and userid in the query deletes nothing; only the form post
        ' made by Remove does, as the next two asserts show.
        objBrowser.Get("user_list.aspx?del=1&userid=" & intUserID)
        Assert.NotNull(UserID(strName))
        Assert.DoesNotContain("Zed" & strName, Remove(objBrowser, intUserID))
        Assert.Null(UserID(strName))
    End Sub

    <Fact>
    Public Sub AnOrdinaryUserCanNeitherSaveNorRemoveUsers()
        Dim strName As String = "o" & Database.Tag()
        Database.Scalar("INSERT INTO tbl_VERSUsers (Username, Password, UserType, FirstName, LastName, LogonStatus) VALUES (@p0, 'pw', 3, 'O', 'U', 1)", strName)
        Dim objBrowser As New Browser()
        objBrowser.LogOn(strName, "pw")
        Assert.Matches("id=""btnAdd""[^>]*disabled", objBrowser.Get("UserMain.aspx"))
        ' For an ordinary user a save with a new username inserts no row, whatever user type it
        ' asks for.
        Save(objBrowser, "0", New Dictionary(Of String, String) From {{"txtUsername", strName & "x"}, {"lstUserType", "1"}})
        Assert.Null(UserID(strName & "x"))
        Assert.DoesNotContain("value=""admin""", objBrowser.Get("manage_user_details.aspx?userid=1"))
        ' The attempted removal of user 1 must leave the admin row in place.
        Remove(objBrowser, 1)
        Assert.NotNull(UserID("admin"))
    End Sub

    <Fact>
    Public Sub AnErrorEndsOnOpenErrorAndItsReportIsSentToTheErrorLog()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        ' Requesting a page that does not exist redirects to OpenError.aspx with the error ID in
        ' the query.
        objBrowser.Get("nosuchpage.aspx")
        Assert.Equal("/OpenError.aspx", objBrowser.Url.AbsolutePath)
        ' Takes the text after the first "="; this assumes the query holds only ErrorID=value.
        Dim strErrorID As String = objBrowser.Url.Query.Split("="c)(1)
        Assert.Contains("value=""" & strErrorID & """", objBrowser.Html)
        Dim strOpenError As String = objBrowser.Html
        Assert.Contains("/nosuchpage.aspx", objBrowser.Get("ViewErrorReport.aspx?ReportID=" & strErrorID))

        ' Html and Url are set back to the OpenError page because the ViewErrorReport request
        ' replaced them and Post submits the current page's form.
        objBrowser.Html = strOpenError
        objBrowser.Url = New Uri(Browser.BaseUrl & "OpenError.aspx?ErrorID=" & strErrorID)
        Dim strSent As String = objBrowser.Post(New Dictionary(Of String, String) From {{"hdnSend", "1"}})
        Assert.Contains("onload=""CmdReportSent();""", strSent)
        ' The confirmation page no longer links to the report once it has been sent.
        Assert.DoesNotContain("ReportID=" & strErrorID, strSent)
        Dim strFolder As String = Path.Combine(Browser.RepositoryRoot, "stubs", "ErrorLogService", "reports")
        ' The stub error-log service writes each received report to a file in this folder; one of
        ' them must name the failing page.
        Assert.Contains(Directory.GetFiles(strFolder), Function(f) File.ReadAllText(f).Contains("/nosuchpage.aspx"))
        ' After sending, the report can no longer be viewed, yet the request still ends on
        ' ViewErrorReport.aspx, with or without a ReportID, rather than being redirected.
        Assert.DoesNotContain("/nosuchpage.aspx", objBrowser.Get("ViewErrorReport.aspx?ReportID=" & strErrorID))
        Assert.Equal("/ViewErrorReport.aspx", objBrowser.Url.AbsolutePath)
        objBrowser.Get("ViewErrorReport.aspx")
        Assert.Equal("/ViewErrorReport.aspx", objBrowser.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub ReportIsSavedListedAndReturnedByReport1()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Assert.Contains("report_list.aspx?dmode=1", objBrowser.Get("reportsmain.aspx?dmode=1"))
        Dim strName As String = "Report " & Database.Tag()
        objBrowser.Get("ManageReport.aspx?ReportID=0")
        ' ReportID=0 gives an empty form; posting btnSave creates a new report.
        objBrowser.Post(New Dictionary(Of String, String) From {{"txtName", strName}, {"txtDescription", "It's <new> & fine"}, {"txtReport", "SELECT 1"}, {"btnSave", "Save"}})
        Dim strHtml As String = objBrowser.Get("report_list.aspx?dmode=0")
        Assert.Contains(strName, strHtml)
        ' Captures the numeric ID passed to cmdSelect on the row whose first cell starts with the
        ' report name.
        Dim strID As String = Regex.Match(strHtml, "cmdSelect\(this, (\d+)\);""[^>]*>\s*<td>" & strName).Groups(1).Value
        Dim strXml As String = objBrowser.Get("Report1.asmx/GetReportByID?intReportID=" & strID)
        Assert.Contains("<ReportName>" & strName & "</ReportName>", strXml)
        ' The service escapes "<", ">" and "&" in the description but leaves the apostrophe, and
        ' returns the query text inside CDATA.
        Assert.Contains("<Description>It's &lt;new&gt; &amp; fine</Description>", strXml)
        Assert.Contains("<![CDATA[SELECT 1]]>", strXml)
    End Sub

End Class
