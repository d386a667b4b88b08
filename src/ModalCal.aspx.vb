#Region "Imports"

Imports Microsoft.VisualBasic

#End Region


Public Class ModalCal
    Inherits System.Web.UI.Page
    Protected WithEvents ifmCalendar As System.Web.UI.HtmlControls.HtmlGenericControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            Dim currdate As String = Request.QueryString("currdate")
            Dim [field] As String = Request.QueryString("field")
            ' A calmode that isn't numeric makes CInt throw, so the page fails instead of loading
            ' the calendar.
            Dim calmode As Integer = CInt(Request.QueryString("calmode"))
            ' Values are URL-encoded so an & or = in them can't split or add frame parameters;
            ' calmode, already an integer, needs none.
            ifmCalendar.Attributes.Add("src", "calendar.aspx?currdate=" & Server.UrlEncode(currdate) & "&field=" & Server.UrlEncode([field]) & "&calmode=" & calmode)
        End If
    End Sub

End Class
