Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration.ConfigurationSettings
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web.Services

''' <summary>
''' Web service for looking up staff, assigning staff to roster shifts, checking leave and saving
''' roster notes. Each method passes the configured connection string to SqlHelper for its call.
''' </summary>
<WebService(Namespace:="http://tempuri.org/SyraBex/wsStaffMember")> _
Public Class wsStaffMember
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Region setting given to DateFormat before GetAvailableStaff and CheckCurrentLeaveCount
    ''' convert their date strings.
    ''' </summary>
    Dim intRegion As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("Region"), Integer)
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Only GetStaffMemberByID uses this, building fresh SQL text on each call.
    ''' </summary>
    Dim strSQL As String

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    <WebMethod()> Public Function GetAvailableStaff(ByVal FullName As String, ByVal RosterID As Integer, ByVal WeekNum As Integer, ByVal ShiftID As Integer, ByVal DayID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal Casual As Integer) As DataSet
        Dim dtFormat As DateFormat

        dtFormat = New DateFormat
        dtFormat.Region = intRegion

        Dim blnCasual As Boolean = False

        ' Only exactly 1 turns on the casual flag; 0, 2 or -1 all leave it False.
        If Casual = 1 Then
            blnCasual = True
        End If

        Dim sqlParam(8) As SqlParameter
        sqlParam(0) = New SqlParameter("@WeekNum", WeekNum)
        sqlParam(1) = New SqlParameter("@RosterID", RosterID)
        sqlParam(2) = New SqlParameter("@ShiftID", ShiftID)
        sqlParam(3) = New SqlParameter("@WeekDay", DayID)
        sqlParam(4) = New SqlParameter("@FullName", FullName)
        sqlParam(5) = New SqlParameter("@StartTime", dtFormat.CorrectFormat(StartDate))
        sqlParam(6) = New SqlParameter("@EndTime", dtFormat.CorrectFormat(EndDate))
        ' This method always sends False for the coordinator flag.
        sqlParam(7) = New SqlParameter("@CoordinatorShift", False)
        sqlParam(8) = New SqlParameter("@Casual", blnCasual)

        Return SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_GetAvailableStaffMembers", sqlParam)
    End Function

    <WebMethod()> Public Function GetStaffMember() As DataSet
        Return SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_GetStaffMembers")
    End Function

    ''' <summary>
    ''' Returns every column of the matching staff row; an id with no match gives a DataSet whose
    ''' table is empty.
    ''' </summary>
    <WebMethod()> Public Function GetStaffMemberByID(ByVal StaffID As Integer) As DataSet
        strSQL = "Select * From tbl_VERSStaffMember Where pkStaffID = " & StaffID
        Return SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
    End Function

    ''' <summary>
    ''' Reports True when sp_AddNewRosterShift reports at least one affected row. Zero rows, or the
    ''' -1 that ExecuteNonQuery returns when row counts are turned off, both give False.
    ''' </summary>
    <WebMethod()> Public Function AddStaffToRosterShift(ByVal RosterID As Integer, ByVal StaffID As Integer, ByVal ShiftID As Integer, _
            ByVal WeekNum As Integer, ByVal WeekDayID As Integer, ByVal SlotNo As Integer) As Boolean
        Dim blnResult As Boolean = False
        Dim sqlParams(5) As SqlParameter
        Dim intResult As Integer

        sqlParams(0) = New SqlParameter("@RosterID", RosterID)
        sqlParams(1) = New SqlParameter("@SlotNo", SlotNo)
        sqlParams(2) = New SqlParameter("@ShiftID", ShiftID)
        sqlParams(3) = New SqlParameter("@WeekNum", WeekNum)
        sqlParams(4) = New SqlParameter("@WeekDay", WeekDayID)
        sqlParams(5) = New SqlParameter("@StaffID", StaffID)

        intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "sp_AddNewRosterShift", sqlParams)

        If intResult > 0 Then
            blnResult = True
        End If

        Return blnResult
    End Function

    ''' <summary>
    ''' Deletes by roster, shift, week, weekday and staff, without a slot number. The True/False
    ''' result follows the same affected-rows rule as AddStaffToRosterShift.
    ''' </summary>
    <WebMethod()> Public Function DeleteStaffFromRosterShift(ByVal RosterID As Integer, ByVal StaffID As Integer, ByVal ShiftID As Integer, _
            ByVal WeekNum As Integer, ByVal WeekDayID As Integer) As Boolean
        Dim blnResult As Boolean = False
        Dim sqlParams(4) As SqlParameter
        Dim intResult As Integer

        sqlParams(0) = New SqlParameter("@RosterID", RosterID)
        sqlParams(1) = New SqlParameter("@ShiftID", ShiftID)
        sqlParams(2) = New SqlParameter("@WeekNum", WeekNum)
        sqlParams(3) = New SqlParameter("@WeekDay", WeekDayID)
        sqlParams(4) = New SqlParameter("@StaffID", StaffID)

        intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "sp_DeleteRosterShift", sqlParams)

        If intResult > 0 Then
            blnResult = True
        End If

        Return blnResult
    End Function

    ''' <summary>
    ''' Both date strings are converted by the region-aware DateFormat before going to
    ''' sp_CurrentOnLeaveCount, whose DataSet is returned as is.
    ''' </summary>
    <WebMethod()> Public Function CheckCurrentLeaveCount(ByVal StaffID As Integer, ByVal StartDate As String, ByVal EndDate As String) As DataSet
        Dim dtformat As DateFormat = New DateFormat
        dtformat.Region = intRegion

        Dim sqlParams(2) As SqlParameter

        sqlParams(0) = New SqlParameter("@StaffID", StaffID)
        sqlParams(1) = New SqlParameter("@StartDateTime", dtformat.CorrectFormat(StartDate))
        sqlParams(2) = New SqlParameter("@EndDateTime", dtformat.CorrectFormat(EndDate))

        Return SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CurrentOnLeaveCount", sqlParams)
    End Function

    ''' <summary>
    ''' Copies the four arguments onto a RosterNotes object and leaves the saving to its
    ''' SaveRosterNotes method. No return value is assigned, so the caller receives Nothing.
    ''' </summary>
    <WebMethod()> Public Function AddRosterNotes(ByVal RosterID As Integer, ByVal WeekNum As Integer, _
                                                 ByVal WeekdayID As Integer, ByVal RosterNotes As String)

        Dim objRosterNotes As RosterNotes = New RosterNotes
        objRosterNotes.RosterID = RosterID
        objRosterNotes.WeekdayID = WeekdayID
        objRosterNotes.WeekNum = WeekNum
        objRosterNotes.Notes = RosterNotes
        objRosterNotes.SaveRosterNotes()
    End Function
End Class
