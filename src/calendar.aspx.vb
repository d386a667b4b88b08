''' <summary>
''' Fills a calendar page's starting values on first load. It reads a field name, a current date and
''' a mode from the query string, and writes day, month, year, a 12-hour time and an AM/PM flag into
''' literals on the page. The date is normalized through a DateFormat object whose Region comes from
''' the Region app setting before it is parsed. If that fails, the page starts at today, 12:00 with
''' flag 0. Mode "1" hides the time row, and on postback none of this runs.
''' </summary>
Public Class calendar
    Inherits System.Web.UI.Page

    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal2 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal3 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal4 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal5 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal6 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal7 As System.Web.UI.WebControls.Literal
    Protected WithEvents settime As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Literal8 As System.Web.UI.WebControls.Literal

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Literal9 As System.Web.UI.WebControls.Literal

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Public oDateFormat As New DateFormat

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim strField As String        
        Dim intGetDay, intGetMonth, intGetYear As Integer
        Dim intGetHour, intGetMinutes, intGetAmPm As Integer
        Dim strCurrentDate, strCalmode As String

        If Page.IsPostBack = False Then
            strField = Request.QueryString("field")
            strCurrentDate = Request.QueryString("currdate")
            strCalmode = Request.QueryString("calmode")

            ' A missing calmode arrives as Nothing, which VB's string = treats as equal to "", so
            ' it falls back to mode "0".
            If strCalmode = "" Then
                strCalmode = "0"
            End If


            If strCalmode = "1" Then
                settime.Visible = False
            End If

            oDateFormat.Region = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))

            ' CorrectFormat runs once to test the value and again to keep it. The Day, Month,
            ' Year, Hour and Minute calls then parse the normalized string.
            If IsDate(oDateFormat.CorrectFormat(strCurrentDate)) = True Then
                strCurrentDate = oDateFormat.CorrectFormat(strCurrentDate)
                intGetDay = Microsoft.VisualBasic.DateAndTime.Day(strCurrentDate)
                intGetMonth = Microsoft.VisualBasic.DateAndTime.Month(strCurrentDate)
                intGetYear = Microsoft.VisualBasic.DateAndTime.Year(strCurrentDate)
                intGetHour = Hour(strCurrentDate)

                ' Converts to a 12-hour clock: hour 0 becomes 12 and hours 13-23 drop by 12. The
                ' AM/PM flag comes from the original hour, 0 before noon and 1 from noon on. So
                ' 00:30 gives 12:30 with flag 0, 12:10 gives 12:10 with flag 1, and 15:05 gives
                ' 3:05 with flag 1.
                If intGetHour = 0 Then
                    intGetHour = 12
                End If
                If intGetHour > 12 Then
                    intGetHour = intGetHour - 12
                End If
                If Hour(strCurrentDate) < 12 Then
                    intGetAmPm = 0
                Else
                    intGetAmPm = 1
                End If

                intGetMinutes = Minute(strCurrentDate)

            Else
                intGetDay = Microsoft.VisualBasic.DateAndTime.Day(Today)
                intGetMonth = Microsoft.VisualBasic.DateAndTime.Month(Today)
                intGetYear = Microsoft.VisualBasic.DateAndTime.Year(Today)
                ' Fallback for a missing or unparseable date: today at 12:00 with flag 0, which is
                ' midnight in 12-hour form.
                intGetHour = 12
                intGetMinutes = 0
                intGetAmPm = 0


            End If
            ' The field name and mode come straight from the query string and are HTML-encoded
            ' before output. The numeric values are turned into text by implicit conversion.
            Literal1.Text = Server.HtmlEncode(strField)
            Literal2.Text = ""
            Literal3.Text = intGetDay
            Literal4.Text = intGetMonth
            Literal5.Text = intGetYear

            'Time settings
            Literal6.Text = intGetHour
            Literal7.Text = intGetMinutes
            Literal8.Text = intGetAmPm
            Literal9.Text = Server.HtmlEncode(strCalmode)
            ' DataBind runs only after every literal is set, so binding expressions on the page
            ' see the final values.
            Page.DataBind()
        End If
    End Sub

End Class
