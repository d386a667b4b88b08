Option Strict On
Option Explicit On
Imports System.Configuration

Public Class activate
    Inherits System.Web.UI.Page
    Protected WithEvents txtLicenseKey As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSysMessage As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Read from the ERSDSN app setting for each page instance. It is passed to the licence object
    ''' as its connection string.
    ''' </summary>
    Private strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '-- Program Variables
        Dim strLicense As String
        ' The flag is inverted: True means the key has not been accepted. Only a True return from
        ' SetLicenseKey clears it, so any other outcome reports an invalid key.
        Dim boolLicense As Boolean

        '-- Defaults
        strLicense = ""
        boolLicense = True

        '-- Test if POST
        If Page.IsPostBack = True Then

            '-- Initialise Variables
            strLicense = txtLicenseKey.Text

            '-- Create Object and test
            Dim objLicense As New ApplicationLicense
            objLicense.ConnectionString = strConnect

            '-- Set License key
            If objLicense.SetLicenseKey(strLicense) = True Then

                '-- Valid
                boolLicense = False

            End If

            '-- Unload Object
            objLicense = Nothing

            '-- Response
            If boolLicense = True Then

                '-- Error
                lblSysMessage.Text = "Invalid License Key"

            Else

                '-- OK - Popup Message

                Dim objClient As New ClientUtils
                ' Only a successful activation closes the window. A rejected key keeps the page
                ' open and shows the message.
                objClient.CloseThisWindow(Me)

            End If

        End If
    End Sub
End Class
