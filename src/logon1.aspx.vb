Imports System.Web.Security
Imports Microsoft.ApplicationBlocks.Data

Public Class Logon1
    Inherits System.Web.UI.Page
    Public oUserDetails As New UserDetails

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

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The system will redirect the user to PageName.aspx?ReturnUrl=http://AppRoot/PageName.aspx
        ' if the user is denied access

        Dim strUser As String = User.Identity.Name

        ' Check if the Password has been typed on to the page?
        If Not IsPostBack Then
            lblLabel1.Text = ""
        Else
            Call Logon_Click()
        End If

    End Sub
    Public Sub Logon_Click()
        ' Initialise the logon details
        Dim blnLogon As Boolean
        Dim intUserID As Integer
        Dim strDBPassword As String

        Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
        Dim strMessage As String
        Dim strPassword As String
        Dim strSQL As String
        Dim strUsername As String = txtUsername.Text

        strPassword = txtPassword.Text
        blnLogon = False
        strSQL = "SELECT UserID, Username, Password, LogonStatus From tbl_VERSUsers Where Username = @Username"
        strMessage = "Invalid credentials, please re-enter."

        Dim drLogonDetails As SqlClient.SqlDataReader
        Try
            drLogonDetails = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlClient.SqlParameter("@Username", strUsername))

            If drLogonDetails.Read AndAlso Not IsDBNull(drLogonDetails("Password")) Then
                ' User exists and has a password assigned

                strDBPassword = drLogonDetails("Password")
                If strDBPassword = strPassword Then
                    intUserID = CInt(drLogonDetails("UserID"))
                    If drLogonDetails("LogonStatus") = True Then
                        blnLogon = True
                    Else
                        strMessage = "Account disabled"
                    End If
                End If
            End If

            drLogonDetails.Close()

            If blnLogon Then
                oUserDetails.UserID = intUserID
                oUserDetails.Username = strUsername
                oUserDetails.SetUserDetails()
                Session("ERS_USER") = oUserDetails
            End If
        Catch objException As Exception
            lblLabel1.Text = "Error Accessing Database.<br />" & objException.Message & "<br />" & objException.Source
            lblLabel1.Text = "<BR />" & lblLabel1.Text & strSQL
            Exit Sub
        Finally
            ' Closed here as well, so an error after the reader opens still releases its connection.
            If Not drLogonDetails Is Nothing Then drLogonDetails.Close()
        End Try

        If blnLogon Then
            FormsAuthentication.RedirectFromLoginPage(txtUsername.Text, False)
        Else
            lblLabel1.Text = strMessage
        End If

    End Sub

End Class
