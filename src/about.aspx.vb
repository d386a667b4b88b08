Option Strict On
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI

Public Class about

    Inherits System.Web.UI.Page
    Protected WithEvents hdnPassword As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Public, so that binding expressions in the markup can reach it.
    ''' </summary>
    Public objAssemblyInfo As New ProjectInfo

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
    ''' Page.DataBind evaluates every data-binding expression in the markup. Without this call,
    ''' those expressions render nothing.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Page.DataBind()
    End Sub
End Class
