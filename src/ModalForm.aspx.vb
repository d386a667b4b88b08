''' <summary>
''' Hosts another page inside a modal-style wrapper whose title, target URL, width and height come
''' from the query string. Each value is HTML-encoded into a public field that Page.DataBind places
''' in the markup. FormURL is accepted only when IsLocalUrl passes, and the width and height default
''' to "100%". These values are read only on the first request, and view state is turned off.
''' </summary>
Public Class ModalForm
    Inherits System.Web.UI.Page

    Public strPageTitle As String
    Public strFormURL As String
    Public strWindowWidth As String = "100%"
    Public strWindowHeight As String = "100%"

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            If Request.QueryString("FormURL") <> "" AndAlso IsLocalUrl(Request.QueryString("FormURL")) Then strFormURL = Server.HtmlEncode(Request.QueryString("FormURL"))
            If Request.QueryString("PageTitle") <> "" Then strPageTitle = Server.HtmlEncode(Request.QueryString("PageTitle"))
            If Request.QueryString("Width") <> "" Then strWindowWidth = Server.HtmlEncode(Request.QueryString("Width"))
            If Request.QueryString("Height") <> "" Then strWindowHeight = Server.HtmlEncode(Request.QueryString("Height"))
        End If
        Page.EnableViewState = False
        Page.DataBind()

    End Sub

    Private Function IsLocalUrl(ByVal strUrl As String) As Boolean
        If strUrl.StartsWith("//") Or strUrl.StartsWith("\") Or strUrl.StartsWith("/\") Then Return False
        Dim intColon As Integer = strUrl.IndexOf(":")
        If intColon = -1 Then Return True
        Dim intEnd As Integer = strUrl.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Return intEnd <> -1 And intEnd < intColon
    End Function

End Class
