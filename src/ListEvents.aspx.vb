' Shows the events running on one day. Page_Load reads the TDate query-string value, writes it as
' a long-date heading, and binds the grid to each event whose start-to-end day range covers that
' date. Check_Events then works on each bound row, turning it into an entry that passes its event
' ID to page script on double-click.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.UI.WebControls

Public Class ListEvents
    Inherits System.Web.UI.Page
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim strSQL As String

    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents dgEventCalendar As System.Web.UI.WebControls.DataGrid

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
        'Put user code to initialize the page here
        Dim dsEventDetails As DataSet
        Dim objDateFormat As DateFormat
        Dim strTDate As String = Request.QueryString("TDate")

        objDateFormat = New DateFormat
        objDateFormat.Region = intRegion

        ' A missing TDate comes back as Nothing, which VB treats as equal to "", so the page
        ' renders with no heading and an unbound grid.
        If strTDate <> "" Then
            lblTitle.Text = "<P>" & FormatDateTime(strTDate, Microsoft.VisualBasic.DateFormat.LongDate) & "</P>"
            ' For example, an event from day 3 to day 7 matches a TDate of day 5: DateDiff gives 2
            ' against the start and -2 against the end.
            strSQL = "Select EventID, EventTitle From tbl_EventCalendar Where (DateDiff(d,EventStartDate,@TDate) >= 0 And DateDiff(d,EventEndDate,@TDate) <= 0) "

            dsEventDetails = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, New SqlClient.SqlParameter("@TDate", strTDate))
            dgEventCalendar.DataSource = dsEventDetails.Tables(0).DefaultView
            dgEventCalendar.DataBind()
        End If
    End Sub

    Sub Check_Events(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        'Bind each row returned from the DB to the Calendar
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim objRow As DataRowView = objArgs.Item.DataItem
            objArgs.Item.Attributes("onMouseOver") = "this.style.cursor='default'"
            objArgs.Item.Attributes("title") = "Double click to view this event"
            objArgs.Item.Attributes("onClick") = "CmdRecordClick(this);"
            objArgs.Item.Attributes("ondblClick") = "CmdViewEvent('" & objRow("EventID") & "')"
            ' The title is HTML-encoded so markup in stored titles shows as text.
            objArgs.Item.Cells(0).Text = Server.HtmlEncode("" & objRow("EventTitle"))
        End If
    End Sub

End Class
