Option Strict Off
Option Explicit On

Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Xml
Imports System.String

''' <summary>
''' Web service whose methods run roster checks against the database and return each result as an
''' XmlDocument. Every document is built as a string under a single NewDataSet root, with staff and
''' roster names passed through SecurityElement.Escape.
''' </summary>
<WebService(Namespace:="http://tempuri.org/SyraBex/wsRosterValidation")> _
Public Class wsRosterValidation
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Read from the Region app setting when each instance is created; GetRosterDetails hands it to
    ''' DateFormat so the dates it writes follow that region's short format.
    ''' </summary>
    Dim intRegion As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("Region"), Integer)
    ''' <summary>
    ''' Connection string from the ERSDSN app setting, used by every database call in the class.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Only GetRosterDetails fills this, and it overwrites the text before each use.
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

    ''' <summary>
    ''' The designer container is disposed only on an explicit Dispose (disposing True); the base
    ''' WebService then releases its own resources either way.
    ''' </summary>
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

    ''' <summary>
    ''' Calls sp_CheckRosterWeekendShifts once for the roster and turns each returned staff row into
    ''' a Table element with a fixed weekend-shift message. With no rows the result is just an empty
    ''' NewDataSet element.
    ''' </summary>
    <WebMethod()> Public Function ValidateWeekendShifts(ByVal RosterID As Integer, ByVal TotalWeeks As Integer) As XmlDocument
        Dim i As Integer
        Dim dsStaff As DataSet
        Dim sqlParam(0) As SqlParameter
        Dim strXML As String = ""
        Dim xmlData As XmlDocument = New XmlDocument
        sqlParam(0) = New SqlParameter("@RosterID", RosterID)

        ' Only the first table of the result set is read. pkStaffID is written as it comes, while
        ' FirstName and LastName are escaped so that characters such as & or < cannot break the
        ' XML parsed at the end.
        dsStaff = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CheckRosterWeekendShifts", sqlParam)

        For i = 0 To dsStaff.Tables(0).Rows.Count - 1
            strXML += "<Table>" & _
                        "<pkStaffID>" & dsStaff.Tables(0).Rows(i)("pkStaffID") & "</pkStaffID>" & _
                        "<FirstName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("FirstName")) & "</FirstName>" & _
                        "<LastName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("LastName")) & "</LastName>" & _
                        "<ErrorMessage>The following staff did not complete their required weekend shifts!</ErrorMessage></Table>"
        Next
        dsStaff = Nothing
        ' The NewDataSet wrapper gives LoadXml exactly one root element, whether there are zero,
        ' one or many Table elements.
        strXML = "<NewDataSet>" & strXML & "</NewDataSet>"
        xmlData.LoadXml(strXML)
        Return xmlData
    End Function

    ''' <summary>
    ''' Checks hours day by day, calling sp_CheckStaffHoursCompleted for every week from 1 to
    ''' TotalWeeks and every weekday from 1 to 5. Each staff member is reported once, at the first
    ''' week and day where they appear. For example, TotalWeeks = 2 makes 10 calls, and a staff id
    ''' returned for Week 1 Tuesday and again for Week 2 Friday gives one entry, labelled Week 1 -
    ''' Tuesday. TotalWeeks of 0 or less makes no calls and returns an empty NewDataSet.
    ''' </summary>
    <WebMethod()> Public Function ValidateCompletedHours(ByVal RosterID As Integer, ByVal TotalWeeks As Integer) As XmlDocument
        Dim intWeekDay, intWeekNum, k, d As Integer
        Dim nCount As Integer = 0
        Dim blnFound As Boolean
        Dim sqlParam(0) As SqlParameter
        Dim dsStaff As DataSet
        Dim strXML As String = ""
        Dim xmlData As XmlDocument = New XmlDocument
        ' Staff ids already reported during this call. It is searched linearly before each add,
        ' which is what keeps a staff member to one entry.
        Dim arrstaff As New Collection

        For intWeekNum = 1 To TotalWeeks
            ' With Monday as the first day, WeekdayName maps 1 to 5 onto Monday through Friday.
            For intWeekDay = 1 To 5
                ' ReDim without Preserve replaces the one-slot array from the declaration with
                ' three fresh slots, so each procedure call gets its own new parameters.
                ReDim sqlParam(2)
                sqlParam(0) = New SqlParameter("@RosterID", RosterID)
                sqlParam(1) = New SqlParameter("@WeekNum", intWeekNum)
                sqlParam(2) = New SqlParameter("@WeekDay", intWeekDay)

                dsStaff = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CheckStaffHoursCompleted", sqlParam)
                For k = 0 To dsStaff.Tables(0).Rows.Count - 1
                    blnFound = False

                    For d = 1 To arrstaff.Count
                        ' Option Strict Off makes this a late-bound comparison between the stored
                        ' Object and the row's pkStaffID value.
                        If arrstaff.Item(d) = dsStaff.Tables(0).Rows(k)("pkStaffID") Then
                            blnFound = True
                            Exit For
                        End If
                    Next

                    If blnFound = False Then
                        ' The Collection key must be a string, so nCount becomes "0", "1" and so
                        ' on. Keys stay unique because nCount rises after every add; a repeated
                        ' key would raise an error.
                        arrstaff.Add(dsStaff.Tables(0).Rows(k)("pkStaffID"), nCount)

                        ' Each entry gets its own HoursCompleted wrapper around the Table element,
                        ' which weekend results from ValidateWeekendShifts do not have.
                        strXML += "<HoursCompleted>" & _
                                   "<Table>" & _
                                     "<pkStaffID>" & dsStaff.Tables(0).Rows(k)("pkStaffID") & "</pkStaffID>" & _
                                     "<FirstName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(k)("FirstName")) & "</FirstName>" & _
                                     "<LastName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(k)("LastName")) & "</LastName>" & _
                                     "<WeekPeriod>(Week " & intWeekNum & " - " & WeekdayName(intWeekDay, False, FirstDayOfWeek.Monday) & ")</WeekPeriod>" & _
                                     "<ErrorMessage>The following staff did not complete their required hours!</ErrorMessage>" & _
                                   "</Table>" & _
                                   "</HoursCompleted>"

                        nCount = nCount + 1
                    End If
                Next
                dsStaff = Nothing
            Next
        Next
        ' Wrapping in NewDataSet gives LoadXml one root even when no staff were found.
        strXML = "<NewDataSet>" & strXML & "</NewDataSet>"
        xmlData.LoadXml(strXML)
        Return xmlData
    End Function

    ''' <summary>
    ''' Calls sp_CheckShiftAccessLevel once and writes one Table element per returned row.
    ''' WeekPeriod here comes from the row's own ShiftTime, WeekNum and WeekDay: ShiftTime "07:00",
    ''' WeekNum 2 and WeekDay 3 give "07:00 (Week 2 - Wednesday)". The row's MinAccessLevel is
    ''' inserted into the message.
    ''' </summary>
    <WebMethod()> Public Function ValidateShiftLevel(ByVal RosterID As Integer, ByVal TotalWeeks As Integer) As XmlDocument
        Dim i As Integer
        Dim dsStaff As DataSet
        Dim sqlParam(0) As SqlParameter
        Dim strXML As String = ""
        Dim xmlData As XmlDocument = New XmlDocument
        sqlParam(0) = New SqlParameter("@RosterID", RosterID)


        dsStaff = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CheckShiftAccessLevel", sqlParam)

        ' WeekDay is cast to Integer before WeekdayName, which accepts only 1 to 7 and raises an
        ' argument error for any other value.
        For i = 0 To dsStaff.Tables(0).Rows.Count - 1
            strXML += "<Table>" & _
                        "<pkStaffID>" & dsStaff.Tables(0).Rows(i)("pkStaffID") & "</pkStaffID>" & _
                        "<FirstName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("FirstName")) & "</FirstName>" & _
                        "<LastName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("LastName")) & "</LastName>" & _
                        "<WeekPeriod>" & dsStaff.Tables(0).Rows(i)("ShiftTime") & " (Week " & dsStaff.Tables(0).Rows(i)("WeekNum") & " - " & WeekdayName(CType(dsStaff.Tables(0).Rows(i)("WeekDay"), Integer), False, FirstDayOfWeek.Monday) & ")</WeekPeriod>" & _
                        "<ErrorMessage>The following shifts does not contain a level " & dsStaff.Tables(0).Rows(i)("MinAccessLevel") & " or above staff.</ErrorMessage></Table>"
        Next
        dsStaff = Nothing
        xmlData.LoadXml("<NewDataSet>" & strXML & "</NewDataSet>")
        Return xmlData
    End Function

    ''' <summary>
    ''' Runs the weekend, hours and access-level checks in that order into one document. Their
    ''' entries are wrapped in PartTime, HoursCompleted and AccessLevel respectively, so a caller
    ''' can tell the sources apart by the wrapper element.
    ''' </summary>
    <WebMethod()> Public Function ValidateRoster(ByVal RosterID As Integer, ByVal TotalWeeks As Integer) As XmlDocument
        Dim i, intWeekNum, intWeekDay, d As Integer
        Dim blnFound As Boolean
        Dim nCount As Integer
        Dim sqlParam(0) As SqlParameter
        Dim dsStaff As DataSet
        Dim strXML As String = ""
        Dim xmlData As XmlDocument = New XmlDocument
        Dim arrstaff As Collection

        ' Validate weekend shifts
        sqlParam(0) = New SqlParameter("@RosterID", RosterID)

        ' sqlParam still holds its single declared slot here, which is enough for the
        ' RosterID-only procedure.
        dsStaff = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CheckRosterWeekendShifts", sqlParam)

        For i = 0 To dsStaff.Tables(0).Rows.Count - 1
            strXML += "<PartTime>" & _
                         "<Table>" & _
                         "<pkStaffID>" & dsStaff.Tables(0).Rows(i)("pkStaffID") & "</pkStaffID>" & _
                         "<FirstName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("FirstName")) & "</FirstName>" & _
                         "<LastName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("LastName")) & "</LastName>" & _
                         "<ErrorMessage>The following staff did not complete their required weekend shifts!</ErrorMessage>" & _
                         "</Table>" & _
                         "</PartTime>"
        Next
        dsStaff = Nothing

        ' Validate hours
        nCount = 0
        ' The duplicate check spans every week and day of this call, so a staff member appears at
        ' most once among the HoursCompleted entries.
        arrstaff = New Collection

        For intWeekNum = 1 To TotalWeeks
            ' Unlike ValidateCompletedHours, this covers weekdays 1 to 7, Monday through Sunday,
            ' so it makes 7 × TotalWeeks procedure calls.
            For intWeekDay = 1 To 7
                ReDim sqlParam(2)
                sqlParam(0) = New SqlParameter("@RosterID", RosterID)
                sqlParam(1) = New SqlParameter("@WeekNum", intWeekNum)
                sqlParam(2) = New SqlParameter("@WeekDay", intWeekDay)

                dsStaff = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CheckStaffHoursCompleted", sqlParam)
                For i = 0 To dsStaff.Tables(0).Rows.Count - 1
                    blnFound = False

                    For d = 1 To arrstaff.Count
                        If arrstaff.Item(d) = dsStaff.Tables(0).Rows(i)("pkStaffID") Then
                            blnFound = True
                            Exit For
                        End If
                    Next

                    If blnFound = False Then
                        arrstaff.Add(dsStaff.Tables(0).Rows(i)("pkStaffID"), nCount)

                        strXML += "<HoursCompleted><Table>" & _
                                                "<pkStaffID>" & dsStaff.Tables(0).Rows(i)("pkStaffID") & "</pkStaffID>" & _
                                                "<FirstName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("FirstName")) & "</FirstName>" & _
                                                "<LastName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("LastName")) & "</LastName>" & _
                                                "<WeekPeriod>(Week " & intWeekNum & " - " & WeekdayName(intWeekDay, False, FirstDayOfWeek.Monday) & ")</WeekPeriod>" & _
                                                "<ErrorMessage>The following staff did not complete their required hours!</ErrorMessage>" & _
                                                "</Table></HoursCompleted>"

                        nCount = nCount + 1
                    End If

                Next
                dsStaff = Nothing
            Next
        Next

        ' Shrinks the array back to one slot because sp_CheckShiftAccessLevel takes only RosterID.
        ReDim sqlParam(0)
        sqlParam(0) = New SqlParameter("@RosterID", RosterID)
        dsStaff = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_CheckShiftAccessLevel", sqlParam)

        For i = 0 To dsStaff.Tables(0).Rows.Count - 1
            strXML += "<AccessLevel>" & _
                        "<Table>" & _
                            "<pkStaffID>" & dsStaff.Tables(0).Rows(i)("pkStaffID") & "</pkStaffID>" & _
                            "<FirstName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("FirstName")) & "</FirstName>" & _
                            "<LastName>" & System.Security.SecurityElement.Escape(dsStaff.Tables(0).Rows(i)("LastName")) & "</LastName>" & _
                            "<WeekPeriod>" & dsStaff.Tables(0).Rows(i)("ShiftTime") & " (Week " & dsStaff.Tables(0).Rows(i)("WeekNum") & " - " & WeekdayName(CType(dsStaff.Tables(0).Rows(i)("WeekDay"), Integer), False, FirstDayOfWeek.Monday) & ")</WeekPeriod>" & _
                            "<ErrorMessage>The following shifts does not contain a level " & dsStaff.Tables(0).Rows(i)("MinAccessLevel") & " or above staff.</ErrorMessage>" & _
                        "</Table>" & _
                        "</AccessLevel>"
        Next
        dsStaff = Nothing

        ' All three groups share one NewDataSet root; if every check finds nothing, the document
        ' is an empty NewDataSet.
        xmlData.LoadXml("<NewDataSet>" & strXML & "</NewDataSet>")
        Return xmlData
    End Function

    ''' <summary>
    ''' Returns roster rows for a location, sorted by EndDate, with the three dates formatted
    ''' through a DateFormat set to intRegion. NewEndDate is EndDate plus one day, computed in the
    ''' query.
    ''' </summary>
    <WebMethod()> Public Function GetRosterDetails(ByVal RosterID As Integer, ByVal LocationID As Integer) As XmlDocument
        Dim i As Integer
        Dim ds As DataSet
        Dim dtFormat As DateFormat
        Dim strXML As String = ""
        Dim xmlData As XmlDocument = New XmlDocument
        dtFormat = New DateFormat
        dtFormat.Region = intRegion

        ' A RosterID of 0 selects every roster at the location; any other value selects only the
        ' roster matching both ids.
        If RosterID = 0 Then
            strSQL = "Select pkRosterID, fkLocationID, RosterName, StartDate, EndDate, DateAdd(DAY, 1, EndDate) As NewEndDate From tbl_VERSRoster " & _
                      " WHERE fkLocationID = " & LocationID

        Else
            strSQL = "Select pkRosterID, fkLocationID, RosterName, StartDate, EndDate, DateAdd(DAY, 1, EndDate) As NewEndDate From tbl_VERSRoster " & _
                     "Where pkRosterID = " & RosterID & " AND fkLocationID = " & LocationID
        End If

        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        ' The rows come in no set order; sorted by EndDate, the last one is the last to end.
        ds.Tables(0).DefaultView.Sort = "EndDate"
        ' ToTable copies the rows into a new table named Sorted, in the view's sort order. Adding
        ' it and then removing index 0 leaves Sorted as Tables(0), which is the table the loop
        ' below reads.
        ds.Tables.Add(ds.Tables(0).DefaultView.ToTable("Sorted"))
        ds.Tables.RemoveAt(0)

        For i = 0 To ds.Tables(0).Rows.Count - 1
            strXML += "<Table>" & _
                     "<pkRosterID>" & ds.Tables(0).Rows(i)("pkRosterID") & "</pkRosterID>" & _
                     "<fkLocationID>" & ds.Tables(0).Rows(i)("fkLocationID") & "</fkLocationID>"

            ' A null RosterName becomes an empty element, so DBNull is never passed to Escape.
            If Not IsDBNull(ds.Tables(0).Rows(i)("RosterName")) Then
                strXML += "<RosterName>" & System.Security.SecurityElement.Escape(ds.Tables(0).Rows(i)("RosterName")) & "</RosterName>"
            Else
                strXML += "<RosterName/>"
            End If

            strXML += "<StartDate>" & dtFormat.DisplayShortFormat(ds.Tables(0).Rows(i)("StartDate")) & "</StartDate>" & _
                      "<EndDate>" & dtFormat.DisplayShortFormat(ds.Tables(0).Rows(i)("EndDate")) & "</EndDate>" & _
                      "<NewEndDate>" & dtFormat.DisplayShortFormat(ds.Tables(0).Rows(i)("NewEndDate")) & "</NewEndDate>" & _
                      "</Table>"

        Next
        ds = Nothing
        ' An empty result becomes a NotFound element inside NewDataSet, which a caller can test
        ' for instead of counting Table elements.
        If strXML = "" Then strXML = "<NotFound />"
        xmlData.LoadXml("<NewDataSet>" & strXML & "</NewDataSet>")
        Return xmlData
    End Function
End Class
