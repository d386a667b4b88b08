''' <summary>
''' Lets admin and super users edit one location's details and add shifts to it. On the first
''' request, a numeric LocationID from the query string goes into hdnLocationID, the form is filled
''' from it, and the shifts frame is pointed at that location. On a postback, the hidden flag fields
''' hdnSave and hdnAdd pick whether to save the location or add a shift. The weekday checkboxes are
''' rebuilt on every request before data binding.
''' </summary>
Public Class ManageLocation
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Region setting, handed to DateFormat before shift times are formatted in SaveLocationShift.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")


    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Private strSQL As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents hdnSave As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnStaffID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents chkIsCurrent As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtMinStaff As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtMaxStaff As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents ifmShifts As System.Web.UI.HtmlControls.HtmlGenericControl

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing session user goes to the denied page with ErrorID 1001. A logged-in user who
        ' is neither Admin nor SuperUser goes there with no error ID.
        If IsNothing(Session("ERS_USER")) Then

            Response.Redirect("denied.aspx?ErrorID=1001")

        ElseIf (Not (Session("ERS_USER").UserType = UserType.Admin)) And (Not (Session("ERS_USER").UserType = UserType.SuperUser)) Then
            Response.Redirect("denied.aspx")

        End If

        'Set the SHOW location of the start end time box.
		Me.vdSETime.Location = SyraBex.StartEndTimeBox.LabelLocation.Above


		If Not Page.IsPostBack Then

            ' When LocationID is absent or not numeric, the form stays blank and the shifts frame
            ' gets no source.
            If IsNumeric(Request.QueryString("LocationID")) Then
                hdnLocationID.Value = CInt(Request.QueryString("LocationID"))

                'Populate existing values of the chosen Location
                Get_LocationDetails()
                ifmShifts.Attributes("src") = "LocationShift.aspx?LocationID=" & hdnLocationID.Value
            End If

        Else

            'Save the location details
            If IsNumeric(hdnSave.Value) Then
                If CInt(hdnSave.Value) = 1 Then
                    SaveLocationDetails()
                    hdnSave.Value = ""
                End If

            ElseIf IsNumeric(hdnAdd.Value) Then
                If CInt(hdnAdd.Value) = 1 Then
                    SaveLocationShift()
                    hdnAdd.Value = ""
                End If

            End If

        End If
        ' These checkboxes are created in code and are not kept between requests, so they are
        ' rebuilt every time, after the save handlers have run. SaveLocationShift reads the posted
        ' values from Request.Form, so it does not need the rebuilt controls.
        Display_DayNames()
        Page.DataBind()


    End Sub

    Function SaveLocationShift()
        Dim objLShift As New SyraBex.LocationShiftDetails
        Dim objFormat As New SyraBex.DateFormat

        objFormat.Region = intRegion

			' A blank or non-numeric shift ID leaves ShiftID at the object's default. LocationID
			' is converted without a check.
			If IsNumeric(hdnShiftID.Value) Then objLShift.ShiftID = CInt(hdnShiftID.Value)
		objLShift.LocationID = CInt(hdnLocationID.Value)
		If IsNumeric(txtMinStaff.Value) Then objLShift.MinimumStaff = CInt(txtMinStaff.Value)
		If IsNumeric(txtMaxStaff.Value) Then objLShift.MaximumStaff = CInt(txtMaxStaff.Value)

        ' Start and end times are reformatted for the configured region before they are stored.
        objLShift.StartTime = objFormat.CorrectFormat(vdSETime.StartTime)
        objLShift.EndTime = objFormat.CorrectFormat(vdSETime.EndTime)

        objLShift.ShiftNotes = txtShiftNotes.Text
        objLShift.IsCurrent = chkIsCurrent.Checked

        Dim intCount As Integer
        Dim strWeekdays As String

        ' A checked box posts "on" under its ID. With Monday and Wednesday ticked, the string
        ' becomes "1,3,", and trimming the trailing comma gives "1,3".
        For intCount = 1 To 7
            If UCase(Request.Form("chkWeekday" & intCount)) = "ON" Then
                strWeekdays &= intCount & ","
            End If
        Next

        ' strWeekdays starts as Nothing, which equals "" in VB. If no day is ticked, the method
        ' returns without saving the shift.
        If strWeekdays = "" Then Exit Function
        objLShift.Weekdays = Left(strWeekdays, Len(strWeekdays) - 1)

			objLShift.SetLocationShiftInfo()

    End Function

    Function SaveLocationDetails()
        Dim objLocation As New SyraBex.LocationDetails

        ' Without a numeric hidden ID, LocationID keeps the object's default.
        If IsNumeric(hdnLocationID.Value) Then objLocation.LocationID = CInt(hdnLocationID.Value)
        If IsNumeric(txtMaxLeave.Value) Then objLocation.MaxLeaveAllow = CInt(txtMaxLeave.Value)

        objLocation.LocationName = txtLocation.Value
        objLocation.DisplayName = txtDisplayName.Value
        objLocation.Address1 = txtAddress1.Value
        objLocation.Address2 = txtAddress2.Value
        objLocation.City = txtCity.Value
        objLocation.Telephone1 = txtPhone1.Value
        objLocation.Telephone2 = txtPhone2.Value
        objLocation.Fax1 = txtFax1.Value
        objLocation.Fax2 = txtFax2.Value
        objLocation.Notes = txtNotes.Text

        objLocation.Set_LocationDetails()
		' Writes the object's LocationID back after saving, so later postbacks, such as adding a
		' shift, carry that ID.
		hdnLocationID.Value = objLocation.LocationID


    End Function

    ''' <summary>
    ''' Loads the location named by hdnLocationID and copies each stored value into its matching
    ''' form field.
    ''' </summary>
    Function Get_LocationDetails()
        Dim objLocation As New SyraBex.LocationDetails

        objLocation.LocationID = CInt(hdnLocationID.Value)

        objLocation.Get_LocationDetails()

        txtLocation.Value = objLocation.LocationName
        txtDisplayName.Value = objLocation.DisplayName
        txtAddress1.Value = objLocation.Address1
        txtAddress2.Value = objLocation.Address2
        txtCity.Value = objLocation.City
        txtPhone1.Value = objLocation.Telephone1
        txtPhone2.Value = objLocation.Telephone2
        txtFax1.Value = objLocation.Fax1
        txtFax2.Value = objLocation.Fax2
        txtNotes.Text = objLocation.Notes

        txtMaxLeave.Value = objLocation.MaxLeaveAllow

    End Function
    Function Display_DayNames()
        Dim objTable As New System.Web.UI.HtmlControls.HtmlTable
        objTable.Width = "100%"
        objTable.CellPadding = "2"
        objTable.CellSpacing = "0"
        objTable.Border = "0"
        objTable.Attributes("class") = "style1"

        Dim intCount As Integer
        Dim intCells As Integer

        Dim objCheckBox As System.Web.UI.WebControls.CheckBox
        ' Seven days at three per row: new rows start at counts 0, 3 and 6, giving rows of 3, 3
        ' and 1 cells. intCells restarts at 0 for each row.
        For intCount = 0 To 6

            If intCount Mod 3 = 0 Then
                intCells = 0
                objTable.Rows.Add(New System.Web.UI.HtmlControls.HtmlTableRow)
            End If

            objCheckBox = New System.Web.UI.WebControls.CheckBox
            ' IDs chkWeekday1 to chkWeekday7 are the names SaveLocationShift looks up in
            ' Request.Form.
            objCheckBox.ID = "chkWeekday" & intCount + 1
            ' With FirstDayOfWeek.Monday, day 1 is named Monday, so chkWeekday1 means Monday and
            ' chkWeekday7 means Sunday.
            objCheckBox.Text = WeekdayName(intCount + 1, False, FirstDayOfWeek.Monday)

            AddDayTableCell(objTable, intCells, objCheckBox)
            intCells += 1

        Next

        plcWeekDays.Controls.Add(objTable)
    End Function

 ''' <summary>
 ''' Appends a cell to the last row, then addresses it by intCellID. intCellID must therefore equal
 ''' the number of cells already in that row, which the caller keeps by resetting intCells whenever
 ''' it starts a row.
 ''' </summary>
 Function AddDayTableCell(ByVal objTable As System.Web.UI.HtmlControls.HtmlTable, ByVal intCellID As Integer, _
                ByVal objCheckBox As System.Web.UI.WebControls.CheckBox)

        objTable.Rows(objTable.Rows.Count - 1).Cells.Add(New System.Web.UI.HtmlControls.HtmlTableCell)
        objTable.Rows(objTable.Rows.Count - 1).Cells(intCellID).Align = "left"
        objTable.Rows(objTable.Rows.Count - 1).Cells(intCellID).VAlign = "middle"
        objTable.Rows(objTable.Rows.Count - 1).Cells(intCellID).Controls.Add(objCheckBox)


  End Function

End Class
