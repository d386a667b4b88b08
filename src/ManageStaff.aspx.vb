Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Shows and edits one staff member's details, label flags and locations. On the first request with
''' a numeric StaffID in the query string, it loads the details and the stored location list into
''' the form. On a postback with hdnSave set to 1 by a user who is not read-only, it saves the form
''' through StaffDetails. Every request then rebuilds the label checkboxes and the location, roster,
''' absence and recurrence lists, and binds the page. The fields strLocationID and intHomeLocationID
''' carry location data from Get_StaffLocations or SaveStaffDetails into Display_Location, so one of
''' those two must run before it.
''' </summary>
Public Class ManageStaff
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These settings are read and implicitly converted when each page instance is created, so a
    ''' non-numeric value fails before Page_Load runs.
    ''' </summary>
    Public intExternalContact As Integer = ConfigurationSettings.AppSettings("AllowExternalContacts")
    Public strSmileyPath As String = ConfigurationSettings.AppSettings("SmileyPath")
    Private intRegion As Integer = ConfigurationSettings.AppSettings("Region")
    Private strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Shared scratch text reused by every query method in turn.
    ''' </summary>
    Private strSQL As String
    ''' <summary>
    ''' Comma-separated location IDs, such as "3,7,". Get_StaffLocations fills it from the database
    ''' and SaveStaffDetails from the posted multi-select. Display_Location reads it.
    ''' </summary>
    Private strLocationID As String

    ''' <summary>
    ''' Stays 0 unless a default location is loaded or a numeric selLocation is posted.
    ''' Display_Location preselects the home location by this value.
    ''' </summary>
    Private intHomeLocationID As Integer
    Protected WithEvents txtLevel As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents selReason As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents ifmAvailability As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnAvailabilityID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents selLocation As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents plcLocations As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents plcCheckboxes As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents selRecurrence As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents hdnContactID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtOccurrences As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtHoursperWeek As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtFTE As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtEmployeeID As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents selRLocation As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents selRoster As System.Web.UI.HtmlControls.HtmlSelect

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Protected WithEvents hdnSave As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to 1 for users who are neither Admin nor SuperUser. Page_Load skips saving while it is
    ''' 1.
    ''' </summary>
    Public intReadOnly As Integer = 0
    Protected WithEvents hdnStaffID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtFirstName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtLastName As System.Web.UI.HtmlControls.HtmlInputText
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A session without ERS_USER is sent to the denied page, and the rest of Page_Load does
        ' not run.
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        ElseIf Not CInt(Session("ERS_USER").UserType) = UserType.Admin And Not CInt(Session("ERS_USER").UserType) = UserType.SuperUser Then
            intReadOnly = 1
            btnAdd.Disabled = True


        End If


        If Not Page.IsPostBack Then
            ' An absent or non-numeric StaffID leaves hdnStaffID empty, so the form starts blank
            ' and later steps skip the staff lookups.
            If IsNumeric(Request.QueryString("StaffID")) Then
                hdnStaffID.Value = CInt(Request.QueryString("StaffID"))
                Get_StaffDetails()
                Get_StaffLocations()


            End If
        Else
            If intReadOnly = 0 AndAlso IsNumeric(hdnSave.Value) AndAlso CInt(hdnSave.Value) = 1 Then
                SaveStaffDetails()
                ' Clearing the flag means a later postback saves only if hdnSave is set to 1
                ' again.
                hdnSave.Value = ""
            End If
        End If

        ' This also picks up an ID assigned by SaveStaffDetails earlier in this same request.
        If IsNumeric(hdnStaffID.Value) Then
            ifmAvailability.Attributes("src") = "StaffAvailability.aspx?StaffID=" & hdnStaffID.Value
        End If

        ' These builders run on every request and after any save, so the dynamic controls show the
        ' freshly saved values. On a postback without a save, the location fields are still unset
        ' when Display_Location runs.
        CheckBoxLabels()
        Display_Location()
        Display_Rosters()

        Setup_AbsenceType()

        Setup_Recurrence()



        Page.DataBind()

    End Sub
    ''' <summary>
    ''' Copies the posted form into a StaffDetails and stores it. The dynamic checkboxes and the
    ''' multi-select are recreated only after this runs in Page_Load, so their values are read
    ''' straight from Request.Form by the IDs that CheckBoxLabels and Display_Location give them. A
    ''' non-numeric FTE or level leaves that property at its default.
    ''' </summary>
    Public Function SaveStaffDetails()
        Dim objStaff As New StaffDetails
        If IsNumeric(hdnStaffID.Value) Then
            objStaff.StaffID = CInt(hdnStaffID.Value)
        End If
        If IsNumeric(hdnContactID.Value) Then objStaff.ContactID = CInt(hdnContactID.Value)
        objStaff.EmployeeID = txtEmployeeID.Value
        objStaff.FirstName = txtFirstName.Value
        objStaff.LastName = txtLastName.Value
        objStaff.Notes = txtNotes.Text



        If IsNumeric(txtFTE.Value) Then objStaff.StaffFTE = txtFTE.Value
        If IsNumeric(txtLevel.Value) Then objStaff.AccessLevel = txtLevel.Value

        ' Get the Custom Labels Flags
        If UCase(Request.Form("chkSystemLabel1")) = "ON" Then
            ' An unchecked checkbox posts nothing, so it compares unequal to "ON" and its flag
            ' becomes False. chkSystemLabel1 to chkSystemLabel4 map to the same flags that
            ' CheckBoxLabels checks for LabelIDs 1 to 4.
            objStaff.IsSupervisor = True
        Else
            objStaff.IsSupervisor = False
        End If
        If UCase(Request.Form("chkSystemLabel2")) = "ON" Then
            objStaff.IsCoordinator = True
        Else
            objStaff.IsCoordinator = False
        End If
        If UCase(Request.Form("chkSystemLabel3")) = "ON" Then
            objStaff.Casual = True
        Else
            objStaff.Casual = False
        End If
        If UCase(Request.Form("chkSystemLabel4")) = "ON" Then
            objStaff.CashTrained = True
        Else
            objStaff.CashTrained = False
        End If

        objStaff.Set_StaffDetails()
        ' Writes the ID back after the save, so the iframe and the later builders use it.
        hdnStaffID.Value = objStaff.StaffID

        ' A multi-select posts its chosen values joined by commas, for example "3,7". That string
        ' becomes strLocationID, so Display_Location shows the posted choice again. When nothing
        ' is selected, SetStaffLocations is not called at all.
        If IsNumeric(Request.Form("selLocation")) Then intHomeLocationID = CInt(Request.Form("selLocation"))
        strLocationID = Request.Form("selListLocation")

        If strLocationID <> "" Then
            objStaff.SetStaffLocations(strLocationID, intHomeLocationID)
        End If

    End Function
    ''' <summary>
    ''' The list is cleared first so that items restored on postback are not duplicated. The
    ''' "{Select Below}" entry with value "0" is inserted after loading so that it ends up first.
    ''' </summary>
    Public Function Setup_AbsenceType()
        selReason.Items.Clear()
        strSQL = "Select * From tbl_VERSAbsenceType "
        Dim dtrReturn As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While dtrReturn.Read
            selReason.Items.Add(New ListItem(dtrReturn("AbsenceType"), dtrReturn("pkAbsenceTypeID")))

        End While
        dtrReturn.Close()
        dtrReturn = Nothing
        selReason.Items.Insert(0, New ListItem("{Select Below}", "0"))
    End Function

    Public Function Setup_Recurrence()
        ' The loop below stops at i = 4, so it depends on this array holding exactly four entries.
        ' The placeholder here uses the value "" rather than "0".
        Dim strOptions() As String = New String(3) {"Weekly", "Fortnightly", "Monthly", "Yearly"}
        Dim i As Integer = 0

        selRecurrence.Items.Clear()
        Do Until i = 4
            selRecurrence.Items.Add(New ListItem(strOptions(i), strOptions(i)))
            i += 1
        Loop
        selRecurrence.Items.Insert(0, New ListItem("{Select Below}", ""))


    End Function
    ''' <summary>
    ''' Adds one checkbox per label row, with the ID "chkSystemLabel" followed by the LabelID. When
    ''' a staff ID is known, only LabelIDs 1 to 4 are checked from the stored flags, and any other
    ''' label stays unchecked.
    ''' </summary>
    Public Function CheckBoxLabels()
        Dim chkBox As WebControls.CheckBox
        Dim objStaff As New StaffDetails
        If IsNumeric(hdnStaffID.Value) Then
            objStaff.StaffID = CInt(hdnStaffID.Value)
            objStaff.Get_StaffDetails()
        End If
        strSQL = "Select * From tbl_VERSSystemLabel"
        Dim dtrReturn As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While dtrReturn.Read
            chkBox = New WebControls.CheckBox

            chkBox.ID = "chkSystemLabel" & CInt(dtrReturn("LabelID"))
            chkBox.Text = dtrReturn("CustomLabel") & "&nbsp;"
            If IsNumeric(hdnStaffID.Value) Then

                ' Check if appropriate Flag is set and if so set the check to True
                If CInt(dtrReturn("LabelID")) = 1 Then
                    If objStaff.IsSupervisor Then chkBox.Checked = True
                ElseIf CInt(dtrReturn("LabelID")) = 2 Then
                    If objStaff.IsCoordinator Then chkBox.Checked = True
                ElseIf CInt(dtrReturn("LabelID")) = 3 Then
                    If objStaff.Casual Then chkBox.Checked = True

                ElseIf CInt(dtrReturn("LabelID")) = 4 Then
                    If objStaff.CashTrained Then chkBox.Checked = True
                End If
            End If
            Me.plcCheckboxes.Controls.Add(chkBox)
        End While
        dtrReturn.Close()
        dtrReturn = Nothing

    End Function
    ''' <summary>
    ''' Needs a numeric hdnStaffID, because CInt fails otherwise. Page_Load calls it only after that
    ''' check.
    ''' </summary>
    Public Function Get_StaffDetails()
        Dim objStaff As New StaffDetails
        objStaff.StaffID = CInt(hdnStaffID.Value)
        objStaff.Get_StaffDetails()
        hdnContactID.Value = objStaff.ContactID
        txtEmployeeID.Value = objStaff.EmployeeID
        txtLevel.Value = objStaff.AccessLevel
        txtFTE.Value = objStaff.StaffFTE
        txtFirstName.Value = objStaff.FirstName
        txtLastName.Value = objStaff.LastName
        txtNotes.Text = objStaff.Notes

    End Function

    ''' <summary>
    ''' Builds strLocationID with a trailing comma, for example "3,7,". A row with a null IsDefault
    ''' counts as not default. If several rows are marked default, the last one read becomes
    ''' intHomeLocationID.
    ''' </summary>
    Public Function Get_StaffLocations()
        strLocationID = ""
        strSQL = "Select fkLocationID, IsDefault From tbl_VERSLocationStaff " & _
            " Where fkStaffID = @StaffID"


        Dim dtrReturn As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlClient.SqlParameter("@StaffID", CInt(hdnStaffID.Value)))

        While dtrReturn.Read
            strLocationID = strLocationID & CInt(dtrReturn("fkLocationID")) & ","

            If Not IsDBNull(dtrReturn("IsDefault")) AndAlso CBool(dtrReturn("IsDefault")) Then
                intHomeLocationID = CInt(dtrReturn("fkLocationID"))
            End If
        End While

        dtrReturn.Close()
        dtrReturn = Nothing
    End Function


    ''' <summary>
    ''' Only the placeholder entry is ever added here.
    ''' </summary>
    Public Function Display_Rosters()
        selRoster.Items.Clear()
        selRoster.Items.Insert(0, (New ListItem("{Select Below}", "0")))


    End Function
    Public Function Display_Location()


        ' Splitting "3,7," gives "3", "7" and "". An empty or unset strLocationID gives a single
        ' "". The IsNumeric check below skips those empty entries.
        Dim strTempLocations() As String = Split(strLocationID, ",")
        Dim intCount As Integer = 0
        ' Rebuilt on every request. Its ID "selListLocation" is the form key that SaveStaffDetails
        ' reads.
        Dim selLocations As New HtmlSelectKeepsItems
        selLocations.Attributes("style") = "width:100%"
        selLocations.Size = 5

        selLocations.Multiple = True

        ' selLocation lists every active location for choosing the home one. selRLocation receives
        ' only the assigned locations.
        selLocation.Items.Clear()
        selRLocation.Items.Clear()


        strSQL = "Select pkLocationID, LocationName From tbl_VERSLocation " & _
            " Where Archive = 0" & _
                   " Order By LocationName"
        Dim dtrReturn As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        selLocations.ID = "selListLocation"
        While dtrReturn.Read
            selLocation.Items.Add(New ListItem(dtrReturn("LocationName"), dtrReturn("pkLocationID")))
            ' intCount is the index of this row in both selLocation and selLocations. This holds
            ' only because the placeholders are inserted after the loop, since inserting them
            ' earlier would shift every index by one.
            If CInt(dtrReturn("pkLocationID")) = intHomeLocationID Then
                selLocation.Items(intCount).Selected = True
            End If

            selLocations.Items.Add(New ListItem(dtrReturn("LocationName"), dtrReturn("pkLocationID")))

            Dim i As Integer
            For i = 0 To UBound(strTempLocations)

                ' Exit For stops at the first match, so a location ID repeated in the list is
                ' added to selRLocation only once.
                If IsNumeric(strTempLocations(i)) AndAlso CInt(strTempLocations(i)) = dtrReturn("pkLocationID") Then
                    selRLocation.Items.Add(New ListItem(dtrReturn("LocationName"), dtrReturn("pkLocationID")))
                    selLocations.Items(intCount).Selected = True
                    Exit For
                End If
            Next i
            intCount = intCount + 1
        End While
        dtrReturn.Close()
        dtrReturn = Nothing
        Me.plcLocations.Controls.Add(selLocations)

        selRLocation.Items.Insert(0, (New ListItem("{Select Below}", "0")))
        selLocation.Items.Insert(0, (New ListItem("{Select Below}", "0")))


    End Function

End Class
