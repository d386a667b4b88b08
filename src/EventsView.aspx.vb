' Shows one calendar event on first load: Page_Load reads EventID from the query string, Get_Event
' loads that row through SqlHelper, fills the labels and image, and appends label/value rows to
' Table1 for link, email and contact when present. Page_Load then appends the Close-button row
' after those rows, so it always sits last. IsWebLink decides whether a stored link is rendered as
' an anchor or as plain text. Database text is HTML-encoded before it is shown.
option Explicit On 

Imports System.Configuration
imports System.Web.UI.WebControls
imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.OleDb
Imports System.Data
Public Class EventsView
    Inherits System.Web.UI.Page
    Protected WithEvents lblMonth As System.Web.UI.WebControls.Label
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents lblEventTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblLocation As System.Web.UI.WebControls.Label
    Protected WithEvents lblEventTime As System.Web.UI.WebControls.Label
    Protected WithEvents lblEventCost As System.Web.UI.WebControls.Label
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblEventDetails As System.Web.UI.WebControls.Label
    Protected WithEvents plcAdditionalInfo As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable

    private strConnect as String = ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' The setting is converted to Integer when the page object is built, so a non-numeric value
    ''' makes construction throw.
    ''' </summary>
    private intRegion as integer = ConfigurationSettings.AppSettings("Region")
    private strSQL as String
    ''' <summary>
    ''' Public, so any data-binding expression on the page that refers to it is resolved when
    ''' Page_Load calls Page.DataBind.
    ''' </summary>
    public strStyleSheet as String = ConfigurationSettings.AppSettings("DefaultStyleSheet")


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

        Dim btnClose As New HtmlInputButton()
        ' The button is created on every request, but it is only placed in Table1 on the first
        ' load.
        btnClose.Value = "Close"
        btnClose.Attributes.Add("style", "width:66px")
        btnClose.Attributes.Add("onClick", "window.close();")

        If Not Page.IsPostBack Then

            ' If EventID is absent this is Nothing, and IsNumeric(Nothing) is False, so no lookup
            ' is made.
            dim strEventID as object = request.querystring("EventID")
            ' The query-string text is compared as a number, so "01" also counts as 1 and hides
            ' the Close button.
            if request.querystring("mode")=1 then
                ' The string "false" is converted to the Boolean False.
                btnClose.Visible = "false"
            end if

            ' IsNumeric accepts decimals, and CInt rounds them to even: "3.7" loads event 4 and
            ' "2.5" loads event 2.
            If IsNumeric(strEventID) then
                Get_Event(CInt(strEventID))
            End If

            ' This runs after Get_Event so the button row follows any link, email or contact rows;
            ' ColSpan 2 spans both the caption and value columns.
            Table1.Rows.Add(New HtmlTableRow())
            Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
            Table1.Rows(Table1.Rows.Count - 1).Cells(0).Align = "right"
            Table1.Rows(Table1.Rows.Count - 1).Cells(0).VAlign = "bottom"
            Table1.Rows(Table1.Rows.Count - 1).Cells(0).ColSpan = "2"
            Table1.Rows(Table1.Rows.Count - 1).Cells(0).Height = "100%"

            Table1.Rows(Table1.Rows.Count - 1).Cells(0).Controls.Add(btnClose)

        End If

        ' This runs on postbacks too, even though the table rows are only built on the first load.
        Page.DataBind()

    End Sub


    ''' <summary>
    ''' Fills the page controls from one tbl_EventCalendar row and returns Nothing; EventID is
    ''' untyped and is passed straight into the SQL parameter.
    ''' </summary>
    Function Get_Event(byVal EventID) as Object
        dim intHeight as integer
        dim intWidth as integer
        dim lblData as Label
        dim lblCaption as Label
        dim drEvent as SqlDataReader
        dim ers_DateFormat as New DateFormat
        ' The region must be set before any DisplayShortFormat call so that dates follow the
        ' configured format.
        ers_DateFormat.Region = intRegion

        strSQL = "SELECT * FROM tbl_EventCalendar WHERE EventID = @EventID"
        ' The ID is bound as a parameter rather than concatenated into the SQL text.
        drEvent = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@EventID", EventID))

        Try
        ' If no row matches, the labels keep their markup defaults and no extra rows are added.
        If drEvent.Read Then


            lblMonth.Text = MonthName(Month(drEvent("EventStartDate")), False)
            lblDate.Text = ers_DateFormat.DisplayShortFormat(drEvent("EventStartDate"))

            ' Only month numbers are compared: 28 Jan to 2 Feb gives "January - February", but
            ' January of one year to January of the next shows just "January".
            If Month(drEvent("EventStartDate")) <> Month(drEvent("EventEndDate")) Then
                lblMonth.Text = MonthName(Month(drEvent("EventStartDate")), False) & " - " & MonthName(Month(drEvent("EventEndDate")), False)
            End If

            ' The full values are compared, so a start and end on the same day at different times
            ' still shows a date range.
            If drEvent("EventStartDate") <> drEvent("EventEndDate") Then
                lblDate.Text = ers_DateFormat.DisplayShortFormat(drEvent("EventStartDate")) & " - " & ers_DateFormat.DisplayShortFormat(drEvent("EventEndDate"))
            End If

            ' An image appears only when a file is recorded; otherwise Image1 keeps its markup
            ' visibility.
            If Not IsDbNull(drEvent("EventFile1")) AndAlso drEvent("EventFile1") <> "" Then

                intWidth = drEvent("EventWidth1")
                intHeight = drEvent("EventHeight1")

                ' Keeps the aspect ratio at a maximum width of 200: 400x300 becomes 200x150
                ' (300/(400/200)), and 250x100 becomes 200x80.
                If intWidth > 200 Then
                    intHeight = Int(intHeight / (intWidth / 200))
                    intWidth = 200
                End If

                Image1.Visible = True
                ' The image bytes are served by a separate page keyed on the same EventID.
                Image1.ImageUrl = "get_EventImage.aspx?EventID=" & EventID
                ' Prefixing "" turns a DBNull into an empty string instead of failing the
                ' conversion.
                Image1.AlternateText = "" & drEvent("EventInst")
                Image1.Width = Unit.Pixel(intWidth)
                Image1.Height = Unit.Pixel(intHeight)

            End If

            ' Encoding keeps stored markup from being rendered as HTML in the label.
            lblEventTitle.Text = Server.HtmlEncode("" & drEvent("EventTitle"))

            lblEventDetails.Text = Server.HtmlEncode("" & drEvent("EventDetails"))

            lblLocation.Text = Server.HtmlEncode("" & drEvent("EventLocation"))

            ' Time and cost are only set when present, so a null leaves the label's markup text in
            ' place.
            If Not IsDbNull(drEvent("EventTime")) Then
                lblEventTime.Text = Server.HtmlEncode("" & drEvent("EventTime"))
            End If

            If Not IsDbNull(drEvent("EventCost")) Then
                lblEventCost.Text = Server.HtmlEncode("" & drEvent("EventCost"))
            End If

            If Not IsDbNull(drEvent("EventLink")) AndAlso drEvent("EventLink") <> "" Then

                ' Each optional field adds one row: an 80-wide caption cell, then a 340-wide value
                ' cell.
                lblCaption = New Label()
                lblCaption.CssClass = "heading4"
                lblCaption.Text = "URL:"

                Table1.Rows.Add(New HtmlTableRow())
                Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Align = "left"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).VAlign = "middle"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Width = "80"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Controls.Add(lblCaption)

                lblData = New Label
                lblData.CssClass = "style1"
                ' Encoded once and reused for both the href and the visible text; the scheme check
                ' uses the raw value.
                Dim strLink As String = Server.HtmlEncode("" & drEvent("EventLink"))
                If IsWebLink("" & drEvent("EventLink")) Then
                    lblData.Text = "<a href=""" & strLink & """ target=""" & "_blank" & """>" & strLink & "</a>"
                Else
                    lblData.Text = strLink
                End If

                Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Align = "left"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).VAlign = "middle"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Width = "340"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Controls.Add(lblData)

            End If

            If Not IsDbNull(drEvent("EventEmail")) AndAlso drEvent("EventEmail") <> "" Then

                lblCaption = New Label()
                lblCaption.CssClass = "heading4"
                lblCaption.Text = "Email:"

                Table1.Rows.Add(New HtmlTableRow())
                Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Align = "left"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).VAlign = "middle"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Width = "80"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Controls.Add(lblCaption)

                lblData = New Label()
                lblData.CssClass = "style1"
                ' The address is encoded before it goes into both the mailto href and the link
                ' text.
                lblData.Text = "<a href=""mailto:" & Server.HtmlEncode("" & drEvent("EventEmail")) & """>" & Server.HtmlEncode("" & drEvent("EventEmail")) & "</a>"

                Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Align = "left"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).VAlign = "middle"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Width = "340"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Controls.Add(lblData)

            End If

            If Not IsDbNull(drEvent("EventContact")) AndAlso drEvent("EventContact") <> "" Then

                lblCaption = New Label()
                lblCaption.CssClass = "heading4"
                lblCaption.Text = "Contacts:"

                Table1.Rows.Add(New HtmlTableRow())
                Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Align = "left"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).VAlign = "middle"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Width = "80"
                Table1.Rows(Table1.Rows.Count - 1).Cells(0).Controls.Add(lblCaption)

                lblData = New Label()
                lblData.CssClass = "style1"
                lblData.Text = Server.HtmlEncode("" & drEvent("EventContact"))

                Table1.Rows(Table1.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Align = "left"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).VAlign = "middle"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Width = "340"
                Table1.Rows(Table1.Rows.Count - 1).Cells(1).Controls.Add(lblData)

            End If

        End If

        ' The helper opened the connection for this reader, so closing the reader is what releases
        ' it, even when reading the row fails.
        Finally
        ' Runs even when a column read or conversion above throws.
        drEvent.Close()
        drEvent = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Treats a link as web-safe when it has no scheme: "site/page" (no colon) and "path/a:b"
    ''' (slash before the colon) both return True. When a scheme is present, only http and https
    ''' return True, case-insensitively, so "mailto:x" returns False and is shown as plain text.
    ''' </summary>
    Private Function IsWebLink(ByVal strLink As String) As Boolean
        Dim intColon As Integer = strLink.IndexOf(":")
        Dim intSlash As Integer = strLink.IndexOf("/")
        If intColon < 0 OrElse (intSlash >= 0 AndAlso intSlash < intColon) Then Return True
        ' Surrounding spaces in the scheme are trimmed, so " HTTPS :" still counts as https.
        Dim strScheme As String = strLink.Substring(0, intColon).Trim().ToLower()
        Return strScheme = "http" OrElse strScheme = "https"
    End Function

End Class
