''' <summary>Log on, the licence gate, the automatic log-on and activation.</summary>
Public Class LogOnTests

    ''' <summary>
    ''' Inserts an account directly, with password Secret and UserType 3. blnEnabled goes into
    ''' LogonStatus, and the returned name is what LogOn then uses.
    ''' </summary>
    Private Shared Function NewUser(ByVal blnEnabled As Boolean) As String
        Dim strName As String = "user" & Database.Tag()
        Database.Scalar("INSERT INTO tbl_VERSUsers (Username, Password, UserType, FirstName, LastName, LogonStatus) VALUES (@p0, 'Secret', 3, 'Test', 'User', @p1)", strName, blnEnabled)
        Return strName
    End Function

    <Fact>
    Public Sub LogOnOpensTheSessionAndMainSendsToTheLicencePage()
        Dim objBrowser As New Browser()
        ' After logon the admin lands on default.aspx; main.aspx then sends the session on to
        ' License.aspx with error 1.
        objBrowser.LogOn("admin", "admin")
        Assert.EndsWith("/default.aspx", objBrowser.Url.AbsolutePath)
        objBrowser.Get("main.aspx")
        Assert.Equal("/License.aspx?error=1", objBrowser.Url.PathAndQuery)
        Assert.Contains("Invalid License Key.", objBrowser.Html)
    End Sub

    <Fact>
    Public Sub LogOnGoesOnToTheReturnUrl()
        Dim objBrowser As New Browser()
        objBrowser.Get("about.aspx")
        ' Logging on from the form shown for about.aspx returns to about.aspx.
        objBrowser.Post(New Dictionary(Of String, String) From {{"txtUsername", "admin"}, {"txtPassword", "admin"}, {"btnLogon", "Log On"}})
        Assert.EndsWith("/about.aspx", objBrowser.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub WrongPasswordAndDisabledAccountAreRefused()
        Dim objBrowser As New Browser()
        ' A wrong password and one differing only in case are both refused and stay on
        ' logon1.aspx; a disabled account gets its own message.
        Assert.Contains("Invalid credentials, please re-enter.", objBrowser.LogOn("admin", "wrong"))
        Assert.EndsWith("/logon1.aspx", objBrowser.Url.AbsolutePath)
        Assert.Contains("Invalid credentials, please re-enter.", objBrowser.LogOn("admin", "ADMIN"))
        Assert.Contains("Account disabled", objBrowser.LogOn(NewUser(False), "Secret"))
    End Sub

    <Fact>
    Public Sub AutoLogOnTakesAnEnabledAccountOnlyToMain()
        Dim strName As String = NewUser(True)
        Dim objBrowser As New Browser()
        objBrowser.LogOn(strName, "Secret")
        objBrowser.Get("ntautologon.aspx")
        Assert.Equal("/License.aspx?error=1", objBrowser.Url.PathAndQuery)
        ' LogonStatus is changed in the database while the session is open, and the next
        ' ntautologon.aspx request already sends the user to logon1.aspx.
        Database.Scalar("UPDATE tbl_VERSUsers SET LogonStatus = 0 WHERE Username = @p0", strName)
        objBrowser.Get("ntautologon.aspx")
        Assert.EndsWith("/logon1.aspx", objBrowser.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub ActivateRefusesAnInvalidKeyAndStoresNothing()
        Dim objBrowser As New Browser()
        objBrowser.Get("activate.aspx")
        ' An invalid key is refused, and LicenseKey of settings row 1 stays NULL.
        Assert.Contains("Invalid License Key", objBrowser.Post(New Dictionary(Of String, String) From {{"txtLicenseKey", "ABCDE-12345-FGHIJ-67890"}}))
        Assert.True(IsDBNull(Database.Scalar("SELECT LicenseKey FROM tbl_SystemSettings WHERE RecNum = 1")))
    End Sub

End Class
