Imports System.Configuration

Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Public so the page markup can bind it. A missing setting converts to 0, and a non-numeric
    ''' one throws when the page is constructed.
    ''' </summary>
    Public intSplashDuration As Integer = ConfigurationSettings.AppSettings.Item("SplashDuration")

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
    ''' Evaluates the page's binding expressions, including intSplashDuration.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Page.DataBind()
    End Sub

End Class
