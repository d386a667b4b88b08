Imports System
Imports System.Configuration
Public Class splash
    Inherits System.Web.UI.Page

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

    Public intSplashDuration As Integer = ConfigurationSettings.AppSettings("SplashDuration")
    Public objAssemblyInfo As New ProjectInfo

    ''' <summary>
    ''' Page_Load multiplies the configured SplashDuration by 500, so a setting of 6 gives 3000
    ''' before Page.DataBind exposes the value to the markup.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here

        intSplashDuration = intSplashDuration * 500

        Page.DataBind()
    End Sub

End Class
