Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Public Class usermain
    Inherits System.Web.UI.Page
    Dim oSecurityCheck As New SecurityCheck
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        btnAdd.disabled = True
        btnRemove.disabled = True
        If Not (oSecurityCheck.RunCheck) Then

            Exit Sub
        End If
        If oSecurityCheck.IsAdministrator Then
            btnAdd.disabled = False
            btnRemove.disabled = False
            If oSecurityCheck.IsDemoAdmin Then
                btnAdd.disabled = True
                btnRemove.disabled = True
            End If
        End If
    End Sub

End Class
