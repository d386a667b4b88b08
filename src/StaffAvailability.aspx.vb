Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for a page that lists one staff member's periods of unavailability in a grid and
''' lets admin and super users delete a period or add one, optionally repeated weekly, fortnightly,
''' monthly or yearly. Client script communicates through the hidden inputs: a 1 in hdnDelete or
''' hdnAddNew on postback triggers DeleteRecord or AddUnAvailabilityTime, after which Page_Load
''' clears the flag and reloads the grid through Show_StaffUnAvailability. CheckTemplate formats
''' each bound row and attaches its key for click handling. The staff ID travels between requests in
''' hdnStaffID, and strSQL is shared by the two write methods.
''' </summary>
Public Class StaffAvailability
    Inherits System.Web.UI.Page

    Protected WithEvents dgAvailability As System.Web.UI.WebControls.DataGrid
    Protected WithEvents hdnDelete As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnAvailableID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnAddNew As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnStaffID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnReason As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRecurrence As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOccurrences As System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' The region number selects how DateFormat parses posted dates and displays stored ones. It is
    ''' read from config for each page instance.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim strSQL As String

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

    ''' <summary>
    ''' The order matters: the delete and the add run before the grid is reloaded, so the list shown
    ''' reflects the change made on this postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        ElseIf CInt(Session("ERS_USER").UserType) <> UserType.Admin And CInt(Session("ERS_USER").UserType) <> UserType.SuperUser Then
            ' Column index 3 is hidden for these users.
            Me.dgAvailability.Columns(3).Visible = False
            ' Nor may they delete or add a period, as ManageStaff disables Add for them.
            hdnDelete.Value = ""
            hdnAddNew.Value = ""
        End If

        If Page.IsPostBack = False Then  'first time in
            ' Without a numeric StaffID in the query string, the first request binds nothing and
            ' hdnStaffID stays as posted.
            If IsNumeric(Request.QueryString("StaffID")) = True Then
                ' The ID is kept in a hidden field because later postbacks and every query read it
                ' from there, not from the query string.
                hdnStaffID.Value = CInt(Request.QueryString("StaffID"))
                Show_StaffUnAvailability()
            End If
        Else  'postback
            ' The IsNumeric check guards CInt, since the flag is normally empty between actions.
            If IsNumeric(hdnDelete.Value) = True Then
                If CInt(hdnDelete.Value) = 1 Then  'delete
                    DeleteRecord()
                    ' Clearing the flag stops a later postback, such as a grid click, from
                    ' repeating the delete.
                    hdnDelete.Value = ""
                End If
            End If
            If IsNumeric(hdnAddNew.Value) = True Then
                If CInt(hdnAddNew.Value) = 1 Then  'AddNew
                    AddUnAvailabilityTime()
                    hdnAddNew.Value = ""
                End If
            End If
            Show_StaffUnAvailability()
        End If

        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Deletes the single row whose key is in hdnAvailableID. If that field is empty or
    ''' non-numeric, nothing is sent to the database.
    ''' </summary>
    Function DeleteRecord()
        If IsNumeric(hdnAvailableID.Value) = True Then
            strSQL = "Delete From tbl_VERSStaffMemberAvailability " & _
                        " Where pkAvailabilityID = @pkAvailabilityID"
            Dim arParms(0) As SqlClient.SqlParameter
            arParms(0) = New SqlClient.SqlParameter("@pkAvailabilityID", CDec(hdnAvailableID.Value))
            Dim intRecordsAffected As Integer
            intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arParms)
        End If
    End Function

    ''' <summary>
    ''' Inserts one row for a one-off period, or hdnOccurrences rows when hdnRecurrence names a
    ''' frequency. If Occurrences is 0, the For loop runs zero times and nothing is inserted. A
    ''' frequency other than the four listed matches no Case and inserts nothing. A non-numeric
    ''' Occurrences or Reason fails on conversion before any insert.
    ''' </summary>
    Function AddUnAvailabilityTime()
        Dim intOccurrence, intOccurences As Integer
        Dim dtmSDate, dtmEDate, dtmSDate_C, dtmEDate_C As Date
        Dim intAbsenceTypeID, intRecordsAffected As Integer
        ' The four-slot array is refilled with new parameter objects on each iteration and passed
        ' to every insert.
        Dim arParms(3) As SqlClient.SqlParameter
        Dim objDateFormat As New DateFormat
        objDateFormat.Region = intRegion

        ' Both dates go through the region-configured formatter so that day and month order
        ' matches the region used for display.
        dtmSDate = objDateFormat.CorrectFormat(hdnSDate.Value)
        dtmEDate = objDateFormat.CorrectFormat(hdnEDate.Value)
        intAbsenceTypeID = hdnReason.Value
        Dim strFields As String
        Dim strFrequency As String = hdnRecurrence.Value
        intOccurences = hdnOccurrences.Value

        strFields = "(fkStaffID, fkAbsenceType, UnavailableStart, UnavailableEnd)"
        Dim strValues As String = "(@fkStaffID, @fkAbsenceType, @UnavailableStart, @UnavailableEnd)"

        strSQL = "Insert Into tbl_VERSStaffMemberAvailability " & strFields & " Values " & strValues
        If strFrequency <> "" Then
            Select Case strFrequency
                Case "Weekly"
                    For intOccurrence = 1 To intOccurences
                        arParms(0) = New SqlClient.SqlParameter("@fkStaffID", SqlDbType.Int, 4, "fkStaffID")
                        arParms(0).Value = hdnStaffID.Value
                        arParms(1) = New SqlClient.SqlParameter("@fkAbsenceType", SqlDbType.Int, 4, "fkAbsenceType")
                        arParms(1).Value = intAbsenceTypeID
                        arParms(2) = New SqlClient.SqlParameter("@UnavailableStart", SqlDbType.DateTime, 8, "UnavailableStart")
                        arParms(2).Value = dtmSDate
                        arParms(3) = New SqlClient.SqlParameter("@UnavailableEnd", SqlDbType.DateTime, 8, "UnavailableEnd")
                        arParms(3).Value = dtmEDate

                        ' The dates are shifted only after they are bound, so the first row keeps
                        ' the dates as entered. With 3 occurrences starting on day 1, rows start
                        ' on days 1, 8 and 15.
                        dtmSDate = dtmSDate.AddDays(7)
                        dtmEDate = dtmEDate.AddDays(7)

                        intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arParms)
                    Next
                Case "Fortnightly"
                    For intOccurrence = 1 To intOccurences
                        arParms(0) = New SqlClient.SqlParameter("@fkStaffID", SqlDbType.Int, 4, "fkStaffID")
                        arParms(0).Value = hdnStaffID.Value
                        arParms(1) = New SqlClient.SqlParameter("@fkAbsenceType", SqlDbType.Int, 4, "fkAbsenceType")
                        arParms(1).Value = intAbsenceTypeID
                        arParms(2) = New SqlClient.SqlParameter("@UnavailableStart", SqlDbType.DateTime, 8, "UnavailableStart")
                        arParms(2).Value = dtmSDate
                        arParms(3) = New SqlClient.SqlParameter("@UnavailableEnd", SqlDbType.DateTime, 8, "UnavailableEnd")
                        arParms(3).Value = dtmEDate

                        ' Same pattern as the weekly case with a 14-day step, so 3 occurrences
                        ' from day 1 give days 1, 15 and 29.
                        dtmSDate = dtmSDate.AddDays(14)
                        dtmEDate = dtmEDate.AddDays(14)

                        intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arParms)
                    Next
                Case "Monthly"
                    ' The working copies start at the entered dates. The originals are never
                    ' moved, so each later month is counted from them.
                    dtmSDate_C = dtmSDate
                    dtmEDate_C = dtmEDate
                    For intOccurrence = 1 To intOccurences
                        arParms(0) = New SqlClient.SqlParameter("@fkStaffID", SqlDbType.Int, 4, "fkStaffID")
                        arParms(0).Value = hdnStaffID.Value
                        arParms(1) = New SqlClient.SqlParameter("@fkAbsenceType", SqlDbType.Int, 4, "fkAbsenceType")
                        arParms(1).Value = intAbsenceTypeID
                        arParms(2) = New SqlClient.SqlParameter("@UnavailableStart", SqlDbType.DateTime, 8, "UnavailableStart")
                        arParms(2).Value = dtmSDate_C
                        arParms(3) = New SqlClient.SqlParameter("@UnavailableEnd", SqlDbType.DateTime, 8, "UnavailableEnd")
                        arParms(3).Value = dtmEDate_C

                        ' Offsetting the original by intOccurrence months avoids drift from
                        ' month-end clamping. Jan 31 gives Feb 28 (or 29), then Mar 31, not Mar 28
                        ' as repeated one-month steps would.
                        dtmSDate_C = dtmSDate.AddMonths(intOccurrence)
                        dtmEDate_C = dtmEDate.AddMonths(intOccurrence)

                        intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arParms)
                    Next
                Case "Yearly"
                    dtmSDate_C = dtmSDate
                    dtmEDate_C = dtmEDate
                    For intOccurrence = 1 To intOccurences
                        arParms(0) = New SqlClient.SqlParameter("@fkStaffID", SqlDbType.Int, 4, "fkStaffID")
                        arParms(0).Value = hdnStaffID.Value
                        arParms(1) = New SqlClient.SqlParameter("@fkAbsenceType", SqlDbType.Int, 4, "fkAbsenceType")
                        arParms(1).Value = intAbsenceTypeID
                        arParms(2) = New SqlClient.SqlParameter("@UnavailableStart", SqlDbType.DateTime, 8, "UnavailableStart")
                        arParms(2).Value = dtmSDate_C
                        arParms(3) = New SqlClient.SqlParameter("@UnavailableEnd", SqlDbType.DateTime, 8, "UnavailableEnd")
                        arParms(3).Value = dtmEDate_C

                        ' Counting from the original keeps leap days from drifting. Feb 29 becomes
                        ' Feb 28 in the following years and Feb 29 again when AddYears(4) lands on
                        ' a leap year.
                        dtmSDate_C = dtmSDate.AddYears(intOccurrence)
                        dtmEDate_C = dtmEDate.AddYears(intOccurrence)

                        intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arParms)
                    Next
            End Select
        Else
            ' With no recurrence, exactly one row is inserted with the dates as entered.
            arParms(0) = New SqlClient.SqlParameter("@fkStaffID", SqlDbType.Int, 4, "fkStaffID")
            arParms(0).Value = hdnStaffID.Value
            arParms(1) = New SqlClient.SqlParameter("@fkAbsenceType", SqlDbType.Int, 4, "fkAbsenceType")
            arParms(1).Value = intAbsenceTypeID
            arParms(2) = New SqlClient.SqlParameter("@UnavailableStart", SqlDbType.DateTime, 8, "UnavailableStart")
            arParms(2).Value = dtmSDate
            arParms(3) = New SqlClient.SqlParameter("@UnavailableEnd", SqlDbType.DateTime, 8, "UnavailableEnd")
            arParms(3).Value = dtmEDate
            intRecordsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arParms)
        End If

    End Function

    ''' <summary>
    ''' Runs sp_ShowUnavailableStaff for the staff ID in hdnStaffID and binds the first result table
    ''' to the grid. Each binding raises the per-item formatting in CheckTemplate.
    ''' </summary>
    Function Show_StaffUnAvailability()
        Dim dsAvailability As DataSet
        Dim arParms(0) As SqlClient.SqlParameter
        arParms(0) = New SqlClient.SqlParameter("@StaffID", hdnStaffID.Value)
        dsAvailability = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_ShowUnavailableStaff", arParms)

        dgAvailability.DataSource = dsAvailability.Tables(0).DefaultView
        dgAvailability.DataBind()

    End Function

    ''' <summary>
    ''' Acts only on data rows (Item and AlternatingItem). Header, footer and other item types are
    ''' left untouched.
    ''' </summary>
    Sub CheckTemplate(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then

            Dim drv As DataRowView = CType(objArgs.Item.DataItem, DataRowView)
            Dim lblStartDate As Label = CType(objArgs.Item.FindControl("lblStartDate"), Label)
            Dim lblEndDate As Label = CType(objArgs.Item.FindControl("lblEndDate"), Label)

            Dim objDateFormat As New DateFormat
            objDateFormat.Region = intRegion

            ' Embeds the row's pkAvailabilityID in a cmdRecordClick call, so client script
            ' receives the key of the row clicked.
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, " & drv.Row("pkAvailabilityID") & ");"

            ' Stored start and end values are shown in the same regional format used when parsing
            ' entered dates.
            lblStartDate.Text = objDateFormat.DisplayFormat(drv("UnavailableStart"))
            lblEndDate.Text = objDateFormat.DisplayFormat(drv("UnavailableEnd"))
        End If

    End Sub


End Class
