Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Code-behind for a page that shows one user's details for editing and saves them back to
''' tbl_VERSUsers. The first request fills the form. The postback writes the changes and then sends
''' the browser to close.htm.
''' </summary>
Public Class manage_user_details
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Hidden field read only by Update_Click. When the existing user is updated, the Password
    ''' column is written only if this value is numeric and equals 1.
    ''' </summary>
    Protected WithEvents pwdupdate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtJobTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtState As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtZip As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCountry As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHome As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWork As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMobile As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Display-only element for the signature. The hidden txtSignature below carries the same
    ''' markup back on submit, and that value is the one saved.
    ''' </summary>
    Protected WithEvents divSignature As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtSignature As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstTitle As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstUserType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbLog As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbAssign As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbLookup As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbReports As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbAdminReports As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtOrganisation As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstDefaultQueue As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbFunctions As System.Web.UI.WebControls.CheckBox


    ''' <summary>
    ''' Page-level SQL text used by Set_UserType. Update_Click declares its own local of the same
    ''' name, so the two never share text.
    ''' </summary>
    Dim strSQL As String
    ''' <summary>
    ''' Connection string for every SqlHelper call on this page. The second setting turns on
    ''' encryption of username and password when it is exactly "1"; any other value stores them as
    ''' typed.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim strUNPWDEncryption As String = System.Configuration.ConfigurationSettings.AppSettings("UNPWDEncryption")

    Dim oSecurityCheck As SecurityCheck = New SecurityCheck
    Dim oUtils As utils1 = New utils1

    ''' <summary>
    ''' UserID is reset to 0 at the start of every load, so a UserDetails object filled on an
    ''' earlier request is never reused.
    ''' </summary>
    Public oUserDetails As UserDetails = New UserDetails

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' On the first request this fills the form, decides whether OK is enabled and builds both
    ''' lists. On postback it saves for administrators only, then redirects. Set_UserTitle and
    ''' Set_UserType run after the fields are filled so they can preselect the loaded title and
    ''' type.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        oUserDetails.UserID = 0
        Dim intUserID As Integer
        Dim intUserType As Integer
        Dim strUserTitle As String

        If Not Me.Page.IsPostBack Then
            ' intUserID is an Integer, so the query-string text is converted to a number when it
            ' is assigned here.
            intUserID = Request.QueryString("userid")
            ' The details, password included, are loaded for administrators only.
            If IsNumeric(intUserID) AndAlso oSecurityCheck.RunCheck AndAlso oSecurityCheck.IsAdministrator Then
                ' These defaults mean a failed or skipped load leaves both lists on their "Select
                ' Below" placeholder.
                strUserTitle = ""
                intUserType = 0
                oUserDetails.UserID = intUserID
                ' The form fields are filled only when SetUserDetails returns True. Otherwise
                ' every box stays empty and OK submits a blank form.
                If oUserDetails.SetUserDetails Then
                    ' Mirrors the encryption in Update_Click, so both stored values are shown in
                    ' plain text while the setting is "1".
                    If strUNPWDEncryption = "1" Then
                        oUserDetails.Username = oUtils.DecryptString(oUserDetails.Username)
                        oUserDetails.Password = oUtils.DecryptString(oUserDetails.Password)
                    End If

                    txtUsername.Text = oUserDetails.Username
                    txtPassword.Text = oUserDetails.Password
                    txtFirstName.Text = oUserDetails.UserFirstName
                    txtLastName.Text = oUserDetails.UserLastName
                    txtJobTitle.Text = oUserDetails.JobTitle
                    txtOrganisation.Text = oUserDetails.Organization
                    txtAddress.Text = oUserDetails.Address
                    txtCity.Text = oUserDetails.City
                    txtState.Text = oUserDetails.State
                    txtZip.Text = oUserDetails.Zip
                    txtCountry.Text = oUserDetails.Country
                    txtHome.Text = oUserDetails.Home
                    txtWork.Text = oUserDetails.Work
                    txtMobile.Text = oUserDetails.Mobile
                    txtPage.Text = oUserDetails.Page
                    txtEmail.Text = oUserDetails.Email
                    txtSignature.Value = oUserDetails.Signature
                    ' The same signature string goes into the hidden input value and into the
                    ' div's inner HTML, so the div renders it as markup.
                    divSignature.InnerHtml = oUserDetails.Signature
                    txtNotes.Text = oUserDetails.Notes
                    intUserType = oUserDetails.UserType
                    strUserTitle = oUserDetails.Title
                    ' The checkboxes are only ever set, never cleared, here. A user whose flags
                    ' are all False keeps the default unchecked state.
                    If oUserDetails.LogonStatus Then cbLog.Checked = True
                    If oUserDetails.CanRunReports Then cbReports.Checked = True
                    If oUserDetails.CanRunAdminReports Then cbAdminReports.Checked = True
                End If
            End If
            ' The button is disabled first, then re-enabled only for an administrator who is not a
            ' demo administrator. Every other case, including a failed RunCheck, leaves it
            ' disabled.
            btnOK.Disabled = True
            If oSecurityCheck.RunCheck Then
                If oSecurityCheck.IsAdministrator Then
                    btnOK.Disabled = False
                    If oSecurityCheck.IsDemoAdmin Then btnOK.Disabled = True
                End If
            End If
            ' Clicking the password box calls the client-side function cmdPWDChange.
            txtPassword.Attributes.Add("onclick", "cmdPWDChange();")
            Set_UserTitle(strUserTitle)
            Set_UserType(intUserType)
            ' Binds every data expression on the page once the lists and fields are set.
            Me.Page.DataBind()
        Else
            ' A non-administrator's postback saves nothing but still reaches the redirect below.
            If oSecurityCheck.RunCheck Then
                If oSecurityCheck.IsAdministrator Then
                    Call Update_Click()
                End If
            End If
            Set_UserTitle(strUserTitle)
            Set_UserType(intUserType)
            ' Response.Redirect ends the current response, so the browser goes straight to
            ' close.htm and never sees this page re-rendered.
            Response.Redirect("close.htm")
        End If
    End Sub

    ''' <summary>
    ''' Chooses the statement from the posted userid: 0 means INSERT a new row, and any other number
    ''' means UPDATE that row. The three flag columns go in as literal 1 or 0 from the checkboxes.
    ''' All other values travel as parameters built by MakeParameter.
    ''' </summary>
    Public Function Update_Click()
        Dim strFields As String
        Dim strValues As String
        Dim strSQL As String
        Dim intRowsAffected As Integer
        Dim intUserID As Integer
        Dim strNewUsername As String
        Dim strNewPassword As String
        Dim colParams As New List(Of SqlClient.SqlParameter)

        ' encrypts the user password - otherwise - does nothing
        strNewUsername = txtUsername.Text
        strNewPassword = txtPassword.Text
        ' Runs before either statement is built, so both INSERT and UPDATE receive the encrypted
        ' forms when the setting is "1".
        If strUNPWDEncryption = "1" Then
            strNewUsername = oUtils.EncryptString(strNewUsername)
            strNewPassword = oUtils.EncryptString(strNewPassword)
        End If

        ' The id comes from the posted form field "userid", not from the query string used on the
        ' first request.
        intUserID = Request.Form("userid")
        If IsNumeric(intUserID) Then
            If intUserID = 0 Then
                ' Columns and values must line up one for one. The first twenty pair with named
                ' parameters, and the last three take the literals appended below. Example: only
                ' cbLog checked makes the list end "@Notes, 1, 0, 0)".
                strFields = "(UserType, Username, Password, Title, FirstName, LastName, JobTitle, Organization, Address, City, State, Zip, Country, HomePhone, WorkPhone, MobilePhone, Page, EmailAddress, Signature, Notes, LogonStatus, CanRunReports, CanRunAdminReports)"
                strValues = "(@UserType, @Username, @Password, @Title, @FirstName, @LastName, @JobTitle, @Organization, @Address, @City, @State, @Zip, @Country, @HomePhone, @WorkPhone, @MobilePhone, @Page, @EmailAddress, @Signature, @Notes, "
                If cbLog.Checked Then
                    strValues = strValues & "1, "
                Else
                    strValues = strValues & "0, "
                End If
                If cbReports.Checked Then
                    strValues = strValues & "1, "
                Else
                    strValues = strValues & "0, "
                End If
                If cbAdminReports.Checked Then
                    strValues = strValues & "1"
                Else
                    strValues = strValues & "0"
                End If
                ' The closing parenthesis goes on only after the three flag literals, the last of
                ' which has no trailing comma.
                strValues = strValues & ")"

                strSQL = "INSERT INTO tbl_VERSUsers " & strFields & " VALUES " & strValues
            Else
                strSQL = "UPDATE tbl_VERSUsers " & _
                "Set UserType = @UserType, " & _
                "Username = @Username, "
                ' A non-numeric or empty value skips the CInt call, so the existing password is
                ' kept.
                If IsNumeric(pwdupdate.Value) Then
                    If CInt(pwdupdate.Value) = 1 Then
                        strSQL = strSQL & "Password = @Password, "
                    End If
                End If
                strSQL = strSQL & _
                "Title = @Title, " & _
                "FirstName = @FirstName, " & _
                "LastName = @LastName, " & _
                "JobTitle = @JobTitle, " & _
                "Organization = @Organization, " & _
                "Address = @Address, " & _
                "City = @City, " & _
                "State = @State, " & _
                "Zip = @Zip, " & _
                "Country = @Country, " & _
                "HomePhone = @HomePhone, " & _
                "WorkPhone = @WorkPhone, " & _
                "MobilePhone = @MobilePhone, " & _
                "Page = @Page, " & _
                "EmailAddress = @EmailAddress, " & _
                "Signature = @Signature, " & _
                "Notes = @Notes, "
                If cbLog.Checked Then
                    strSQL = strSQL & "LogonStatus = 1, "
                Else
                    strSQL = strSQL & "LogonStatus = 0, "
                End If
                If cbReports.Checked Then
                    strSQL = strSQL & "CanRunReports = 1, "
                Else
                    strSQL = strSQL & "CanRunReports = 0, "
                End If
                If cbAdminReports.Checked Then
                    ' The last assignment ends with a space and no comma, so the WHERE clause
                    ' appended next joins a valid SET list.
                    strSQL = strSQL & "CanRunAdminReports = 1 "
                Else
                    strSQL = strSQL & "CanRunAdminReports = 0 "
                End If
                ' The row is picked by the integer id converted to text, not by a parameter.
                strSQL = strSQL & _
                " WHERE UserID = " & intUserID.ToString
            End If
            ' The same twenty parameters are added for both statements. In the UPDATE case
            ' @Password is still supplied even when the statement does not reference it.
            colParams.Add(MakeParameter("@UserType", lstUserType.SelectedItem.Value))
            colParams.Add(MakeParameter("@Username", strNewUsername))
            colParams.Add(MakeParameter("@Password", strNewPassword))
            colParams.Add(MakeParameter("@Title", lstTitle.SelectedItem.Value))
            colParams.Add(MakeParameter("@FirstName", txtFirstName.Text))
            colParams.Add(MakeParameter("@LastName", txtLastName.Text))
            colParams.Add(MakeParameter("@JobTitle", txtJobTitle.Text))
            colParams.Add(MakeParameter("@Organization", txtOrganisation.Text))
            colParams.Add(MakeParameter("@Address", txtAddress.Text))
            colParams.Add(MakeParameter("@City", txtCity.Text))
            colParams.Add(MakeParameter("@State", txtState.Text))
            colParams.Add(MakeParameter("@Zip", txtZip.Text))
            colParams.Add(MakeParameter("@Country", txtCountry.Text))
            colParams.Add(MakeParameter("@HomePhone", txtHome.Text))
            colParams.Add(MakeParameter("@WorkPhone", txtWork.Text))
            colParams.Add(MakeParameter("@MobilePhone", txtMobile.Text))
            colParams.Add(MakeParameter("@Page", txtPage.Text))
            colParams.Add(MakeParameter("@EmailAddress", txtEmail.Text))
            colParams.Add(MakeParameter("@Signature", txtSignature.Value))
            colParams.Add(MakeParameter("@Notes", txtNotes.Text))
            ' SqlHelper opens a connection from strConnect, runs the text command with the
            ' parameter array and returns the number of rows changed.
            intRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, colParams.ToArray())
        End If

    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string, so every parameter carries a string value. An empty text
    ''' box is therefore stored as "" rather than NULL.
    ''' </summary>
    Private Function MakeParameter(ByVal strName As String, ByVal strValue As String) As SqlClient.SqlParameter
        If strValue Is Nothing Then strValue = ""
        Return New SqlClient.SqlParameter(strName, strValue)
    End Function

    ''' <summary>
    ''' Fills lstUserType with the active rows of tbl_VERSUserType in UserTypeID order, using the
    ''' type name as text and the id as value. It then puts a placeholder with value 0 first and
    ''' selects the item whose value matches intUserType. Example: for intUserType 3 with items
    ''' [placeholder 0, type 1, type 3], FindByValue("3") gives index 2. A type of 0, or one with no
    ''' matching row, leaves the placeholder selected.
    ''' </summary>
    Public Function Set_UserType(ByVal intUserType As Integer)
        Dim objReader As SqlClient.SqlDataReader
        Dim intSearchIndex As Integer


        strSQL = "Select * From tbl_VERSUserType " & _
        " Where Status = 1 " & _
        " Order By UserTypeID"

        objReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        Do While objReader.Read()
            lstUserType.Items.Add(New ListItem(objReader("UserType"), objReader("UserTypeID")))
        Loop

        ' The reader is closed as soon as the rows are read, before the list is changed any
        ' further.
        objReader.Close()
        objReader = Nothing

        ' Inserted after the database rows so the placeholder always sits at index 0 whatever the
        ' query returns.
        lstUserType.Items.Insert(0, New ListItem("{Select Below}", 0))
        lstUserType.DataBind()

        If Not intUserType = 0 Then
            intSearchIndex = lstUserType.Items.IndexOf(lstUserType.Items.FindByValue(intUserType.ToString))
            If Not intSearchIndex = -1 Then
                lstUserType.SelectedIndex = intSearchIndex
            End If
        End If

    End Function

    Public Function Set_UserTitle(ByVal strUserTitle As String)
        Dim intSearchIndex As Integer

        lstTitle.Items.Add(New ListItem("{ Select Below }", ""))
        lstTitle.Items.Add(New ListItem("Dr", "Dr"))
        lstTitle.Items.Add(New ListItem("Miss", "Miss"))
        lstTitle.Items.Add(New ListItem("Mr", "Mr"))
        lstTitle.Items.Add(New ListItem("Mrs", "Mrs"))
        lstTitle.Items.Add(New ListItem("Ms", "Ms"))
        lstTitle.Items.Add(New ListItem("Prof", "Prof"))
        lstTitle.DataBind()

        If Not strUserTitle = "" Then
            intSearchIndex = lstTitle.Items.IndexOf(lstTitle.Items.FindByText(strUserTitle))
            If Not intSearchIndex = -1 Then
                lstTitle.SelectedIndex = intSearchIndex
            End If
        End If

    End Function


End Class
