''' <summary>The pages that need no database of their own.</summary>
Public Class PageTests

    <Fact>
    Public Sub DeniedSaysSessionExpiredFor1001AndPermissionDeniedOtherwise()
        Dim objBrowser As New Browser()
        ' ErrorID 1001 gives the session message; any other id, here 7, gives the permission
        ' message with a mailto link.
        Assert.Contains("Session Expiried!", objBrowser.Get("denied.aspx?ErrorID=1001"))
        Dim strHtml As String = objBrowser.Get("denied.aspx?ErrorID=7")
        Assert.Contains("Permission Denied", strHtml)
        Assert.Contains("mailto:admin@localhost", strHtml)
    End Sub

    <Fact>
    Public Sub LicenseShowsTheMessageOfItsErrorAndNoneForOthers()
        Dim objBrowser As New Browser()
        ' Errors 1 to 3 each have their own text, while error 4 leaves lblSysMessage empty.
        Assert.Contains("Invalid License Key.", objBrowser.Get("License.aspx?error=1"))
        Assert.Contains("Maximum Number of Licensed Users", objBrowser.Get("License.aspx?error=2"))
        Assert.Contains("Demo Mode: You have exceeded the Maximum Number of Shifts.", objBrowser.Get("License.aspx?error=3"))
        Assert.Contains("<span id=""lblSysMessage""></span>", objBrowser.Get("License.aspx?error=4"))
    End Sub

    <Fact>
    Public Sub LogonWithAnEmptyNameShowsTheValidatorMessage()
        Dim objBrowser As New Browser()
        objBrowser.Get("logon1.aspx")
        ' With only the user name empty, only the user name validator's message is shown.
        Dim strHtml As String = objBrowser.Post(New Dictionary(Of String, String) From {{"txtUsername", ""}, {"txtPassword", "x"}, {"btnLogon", "Log On"}})
        Assert.Contains("Please enter your user name.", strHtml)
        Assert.DoesNotContain("Please enter your password.", strHtml)
    End Sub

    <Fact>
    Public Sub PagesBehindTheLogOnSendAnonymousUsersToIt()
        Dim objBrowser As New Browser()
        ' An anonymous request for a page behind the log-on ends on logon1.aspx.
        objBrowser.Get("about.aspx")
        Assert.EndsWith("/logon1.aspx", objBrowser.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub ModalFormFramesALocalUrlAndRefusesAnotherOne()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        ' FormURL is escaped so that its own query survives. The local url is framed with "?x=1"
        ' kept, Width goes into the frame's width and PageTitle into the page title.
        Dim strHtml As String = objBrowser.Get("ModalForm.aspx?FormURL=" & Uri.EscapeDataString("about.aspx?x=1") & "&PageTitle=Dialog&Width=300")
        Assert.Contains("src=""about.aspx?x=1""", strHtml)
        Assert.Contains("width=""300""", strHtml)
        Assert.Contains("<title>Dialog</title>", strHtml)
        ' Both an absolute url and a scheme-relative "//host" url give an empty frame source.
        Assert.Contains("src=""""", objBrowser.Get("ModalForm.aspx?FormURL=" & Uri.EscapeDataString("http://example.invalid/")))
        Assert.Contains("src=""""", objBrowser.Get("ModalForm.aspx?FormURL=" & Uri.EscapeDataString("//example.invalid/")))
    End Sub

    <Fact>
    Public Sub ButtonBarRendersTheButtonsOfItsXml()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Dim strHtml As String = objBrowser.Get("Custom_Button_Bar.aspx")
        ' Each button of the bar gets a cmdCB<n> function that opens its url. The third button has
        ' no action, so its body is just ";".
        Assert.Contains("function cmdCB1() { window.open('EventCalendar.aspx', '_blank'); }", strHtml)
        Assert.Contains("function cmdCB2() { window.open('about.aspx', 'about', 'width=400,height=300'); }", strHtml)
        Assert.Contains(">Events Calendar</a>", strHtml)
        Assert.Contains("function cmdCB3() { ; }", strHtml)
    End Sub

    <Fact>
    Public Sub AboutSplashAndDefaultShowTheProductAndLeadToMain()
        Dim objBrowser As New Browser()
        objBrowser.LogOn()
        Assert.Contains("Version 1.0.0.0", objBrowser.Get("about.aspx"))
        ' The charset is read from the response header through objClient rather than through
        ' Browser.Get.
        Assert.Equal("utf-8", objBrowser.objClient.GetAsync("about.aspx").Result.Content.Headers.ContentType.CharSet)
        ' splash.aspx moves to main.aspx after 2000 ms, and default.aspx refreshes to main after 4
        ' seconds while framing splash.aspx. SystemRefresh.aspx refreshes every 300 seconds.
        Assert.Contains("location.href = \'main.aspx\';', 2000)", objBrowser.Get("splash.aspx"))
        Dim strHtml As String = objBrowser.Get("default.aspx")
        Assert.Contains("content=""4;URL=main.aspx""", strHtml)
        Assert.Contains("src=""splash.aspx""", strHtml)
        Assert.Contains("content=""300""", objBrowser.Get("SystemRefresh.aspx"))
    End Sub

End Class
