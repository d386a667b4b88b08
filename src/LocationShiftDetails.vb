' Loads and saves one location shift row in tbl_VERSLocationShift, together with its weekday rows
' in tbl_VERSDayShift. Callers set LocationID and ShiftID, then call GetLocationShiftInfo and
' GetShiftDays to fill the other properties. To write, they set the properties and call
' SetLocationShiftInfo. That method updates the existing row or inserts a new one and copies the
' new key into ShiftID, then rewrites the weekday rows for that key through SetShiftDays. Every
' method builds its statement in the shared strSQL field and passes the ERSDSN connection string
' to SqlHelper, so no connection is held between calls.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration

Public Class LocationShiftDetails

#Region "Variables"

    Private _intLocationID As Integer

    Private _intShiftID As Integer

    Private _blnIsCoordinatorShift As Boolean

    Private _blnIsCurrent As Boolean

    Private _intMinStaff As Integer

    Private _intMaxStaff As Integer

    Private _datStartTime As DateTime

    Private _datEndTime As DateTime

    ''' <summary>
    ''' Comma-separated weekday values, such as "a,b". GetShiftDays builds this text and
    ''' SetShiftDays splits it into one tbl_VERSDayShift row per element.
    ''' </summary>
    Private _strWeekdays As String

    Private _strShiftNotes As String

    Private intRegion As Integer = CType(ConfigurationSettings.AppSettings("Region"), Integer)

    ''' <summary>
    ''' Read once when the object is constructed; every query in this class uses this connection
    ''' string.
    ''' </summary>
    Private strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")

    ''' <summary>
    ''' Each method overwrites this field, so after a call it holds only the last statement that
    ''' call ran.
    ''' </summary>
    Private strSQL As String

#End Region

#Region "Properties"

    Public Property LocationID() As Integer
        Get
            Return (_intLocationID)
        End Get
        Set(ByVal Value As Integer)
            _intLocationID = Value
        End Set
    End Property

    Public Property ShiftID() As Integer
        Get
            Return (_intShiftID)
        End Get
        Set(ByVal Value As Integer)
            _intShiftID = Value
        End Set
    End Property

    Public Property MinimumStaff() As Integer
        Get
            Return (_intMinStaff)
        End Get
        Set(ByVal Value As Integer)
            _intMinStaff = Value
        End Set
    End Property

    Public Property MaximumStaff() As Integer
        Get
            Return (_intMaxStaff)
        End Get
        Set(ByVal Value As Integer)
            _intMaxStaff = Value
        End Set
    End Property

    Public Property StartTime() As DateTime
        Get
            Return (_datStartTime)
        End Get
        Set(ByVal Value As DateTime)
            _datStartTime = Value
        End Set
    End Property

    Public Property EndTime() As DateTime
        Get
            Return (_datEndTime)
        End Get
        Set(ByVal Value As DateTime)
            _datEndTime = Value
        End Set
    End Property

    Public Property Weekdays() As String
        Get
            Return (_strWeekdays)
        End Get
        Set(ByVal Value As String)
            _strWeekdays = Value
        End Set
    End Property

    Public Property ShiftNotes() As String
        Get
            Return (_strShiftNotes)
        End Get
        Set(ByVal Value As String)
            _strShiftNotes = Value
        End Set
    End Property

    Public Property CoordinatorShift() As Boolean
        Get
            Return (_blnIsCoordinatorShift)
        End Get
        Set(ByVal Value As Boolean)
            _blnIsCoordinatorShift = Value
        End Set
    End Property

    Public Property IsCurrent() As Boolean
        Get
            Return (_blnIsCurrent)
        End Get
        Set(ByVal Value As Boolean)
            _blnIsCurrent = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Removes every weekday row stored under the current ShiftID. SetShiftDays relies on this so
    ''' that days dropped from Weekdays do not linger in the table.
    ''' </summary>
    Public Function DeleteShiftDays()
        Dim intRows As Integer
        strSQL = "Delete From tbl_VERSDayShift Where fkShiftID = " & _intShiftID
        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
    End Function

    ''' <summary>
    ''' Rebuilds Weekdays from the stored rows for ShiftID; it returns no value and leaves its
    ''' result in the field.
    ''' </summary>
    Public Function GetShiftDays()
        Dim intRows As Integer = 0

        strSQL = "Select * From tbl_VERSDayShift Where fkShiftID = " & _intShiftID
        Dim drReaderSingle As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While drReaderSingle.Read()
            ' Each Weekday value is appended with a trailing comma to the current Weekdays text.
            ' For two rows a and b added to an empty string, this gives "a,b,".
            _strWeekdays = _strWeekdays & drReaderSingle("Weekday") & ","
            intRows += 1
        End While
        drReaderSingle.Close()
        drReaderSingle = Nothing
        ' The trailing comma is trimmed only when at least one row was read, so Len - 1 is never
        ' applied to an untouched value. In the example, "a,b," becomes "a,b".
        If intRows > 0 Then
            _strWeekdays = Left(_strWeekdays, Len(_strWeekdays) - 1)
        End If
    End Function

    Public Function SetShiftDays()
        Dim intCount As Integer
        Dim intRows As Integer
        Dim strRowData As String
        Dim strColumns As String
        Dim strWeekdaysArray As String()

        ' Deleting first means the table ends up holding exactly the elements of Weekdays, with no
        ' duplicates carried over from earlier saves.
        DeleteShiftDays()
        ' An empty Weekdays string still splits into one empty element, so one row with an empty
        ' weekday is inserted.
        strWeekdaysArray = Split(_strWeekdays, ",")
        strColumns = "(fkShiftID, WeekDay)"
        For intCount = 0 To UBound(strWeekdaysArray)
            ' The shift key is placed directly into the SQL text, while the weekday text travels
            ' as the @WeekDay parameter.
            strRowData = "(" & _intShiftID & ", @WeekDay)"
            strSQL = "Insert Into tbl_VERSDayShift " & strColumns & " Values " & strRowData
            intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@WeekDay", strWeekdaysArray(intCount)))
        Next
    End Function

    ''' <summary>
    ''' Matches on both ShiftID and LocationID. If no row matches, every field keeps its prior
    ''' value. A NULL column also leaves its field unchanged, so stale values can survive a load.
    ''' </summary>
    Public Function GetLocationShiftInfo()

        strSQL = "Select * From tbl_VERSLocationShift  Where pkShiftID = " & _intShiftID & " And fkLocationID = " & _intLocationID
        Dim drSingleRecord As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If drSingleRecord.Read() Then
            If Not IsDBNull(drSingleRecord("IsCoordinatorShift")) Then
                _blnIsCoordinatorShift = CType(drSingleRecord("IsCoordinatorShift"), Boolean)
            End If
            If Not IsDBNull(drSingleRecord("IsCurrent")) Then
                _blnIsCurrent = CType(drSingleRecord("IsCurrent"), Boolean)
            End If
            If Not IsDBNull(drSingleRecord("StartTime")) Then
                _datStartTime = CType(drSingleRecord("StartTime"), DateTime)
            End If
            If Not IsDBNull(drSingleRecord("EndTime")) Then
                _datEndTime = CType(drSingleRecord("EndTime"), DateTime)
            End If
            If Not IsDBNull(drSingleRecord("MinNoOfStaff")) Then
                _intMinStaff = CType(drSingleRecord("MinNoOfStaff"), Integer)
            End If
            If Not IsDBNull(drSingleRecord("MaxNoOfStaff")) Then
                _intMaxStaff = CType(drSingleRecord("MaxNoOfStaff"), Integer)
            End If
            If Not IsDBNull(drSingleRecord("Notes")) Then
                _strShiftNotes = CType(drSingleRecord("Notes"), String)
            End If
        End If
        drSingleRecord.Close()
        drSingleRecord = nothing
    End Function

    Public Function SetLocationShiftInfo()

        Dim intRows As Integer
        Dim cParms() As SqlParameter
        Dim strColumns, strRowData As String

        ' Clearing runs before the save. The saved row then sets its own flag afterwards, and ends
        ' up flagged while the location's other rows are cleared. Reversing the order would also
        ' clear the flag on the row just saved.
        If _blnIsCoordinatorShift Then
            ClearCoordinatorShift()
        End If

        ' Chooses between update and insert by whether a row exists for this ShiftID and
        ' LocationID pair. A new shift usually has ShiftID 0, which takes the insert path.
        If LocationShiftExists() Then
            cParms = New SqlParameter(7) {}

            cparms(0) = New SqlParameter("@IsCurrent", SqlDbType.Bit, 1, "IsCurrent")
            cparms(0).Value = _blnIsCurrent

            cparms(1) = New SqlParameter("@StartTime", SqlDbType.DateTime, 8, "StartTime")
            cparms(1).Value = _datStartTime

            cparms(2) = New SqlParameter("@EndTime", SqlDbType.DateTime, 8, "EndTime")
            cparms(2).Value = _datEndTime

            cparms(3) = New SqlParameter("@MinNoOfStaff", SqlDbType.Int, 4, "MinNoOfStaff")
            cparms(3).Value = _intMinStaff

            cparms(4) = New SqlParameter("@MaxNoOfStaff", SqlDbType.Int, 4, "MaxNoOfStaff")
            cparms(4).Value = _intMaxStaff

            ' The size given is the maximum length of the SQL Server text type.
            cparms(5) = New SqlParameter("@Notes", SqlDbType.Text, 1073741823, "Notes")
            cparms(5).Value = _strShiftNotes

            cparms(6) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            ' Now() is the local time of the machine running this code, not the database server's
            ' time.
            cparms(6).Value = Now()

            cparms(7) = New SqlParameter("@IsCoordinatorShift", SqlDbType.Bit, 1, "IsCoordinatorShift")
            cparms(7).Value = _blnIsCoordinatorShift

            strSQL = "Update tbl_VERSLocationShift Set IsCurrent = @IsCurrent, StartTime = @StartTime, EndTime = @EndTime, MinNoOfStaff = @MinNoOfStaff, MaxNoOfStaff = @MaxNoOfStaff, Notes = @Notes, LastUpdated = @LastUpdated, IsCoordinatorShift = @IsCoordinatorShift  Where pkShiftID = " & _intShiftID & " And fkLocationID = " & _intLocationID
            intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.text, strSQL, cparms)
        Else
            ' The insert sends no pkShiftID, so the database assigns the key. Its ten parameters
            ' add DateEntered and fkLocationID to the eight used by the update.
            cParms = New SqlParameter(9) {}

            cparms(0) = New SqlParameter("@IsCurrent", SqlDbType.Bit, 1, "IsCurrent")
            cparms(0).Value = _blnIsCurrent

            cparms(1) = New SqlParameter("@StartTime", SqlDbType.DateTime, 8, "StartTime")
            cparms(1).Value = _datStartTime

            cparms(2) = New SqlParameter("@EndTime", SqlDbType.DateTime, 8, "EndTime")
            cparms(2).Value = _datEndTime

            cparms(3) = New SqlParameter("@MinNoOfStaff", SqlDbType.Int, 4, "MinNoOfStaff")
            cparms(3).Value = _intMinStaff

            cparms(4) = New SqlParameter("@MaxNoOfStaff", SqlDbType.Int, 4, "MaxNoOfStaff")
            cparms(4).Value = _intMaxStaff

            cparms(5) = New SqlParameter("@Notes", SqlDbType.Text, 1073741823, "Notes")
            cparms(5).Value = _strShiftNotes

            cparms(6) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            cparms(6).Value = Now()

            cparms(7) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            cparms(7).Value = Now()

            cparms(8) = New SqlParameter("@fkLocationID", SqlDbType.Int, 4, "fkLocationID")
            cparms(8).Value = _intLocationID

            cparms(9) = New SqlParameter("@IsCoordinatorShift", SqlDbType.Bit, 1, "IsCoordinatorShift")
            cparms(9).Value = _blnIsCoordinatorShift

            strColumns = "(IsCurrent, StartTime, EndTime, MinNoOfStaff, MaxNoOfStaff, Notes, DateEntered, LastUpdated, fkLocationID, IsCoordinatorShift)"
            strRowData = "(@IsCurrent, @StartTime, @EndTime, @MinNoOfStaff, @MaxNoOfStaff, @Notes, @DateEntered, @LastUpdated, @fkLocationID, @IsCoordinatorShift)"

            ' The two statements run as one batch, and the SELECT reads back the row whose key
            ' @@IDENTITY reports for this session.
            strSQL = "Insert Into tbl_VERSLocationShift " & strColumns & " Values " & strRowData & ";Select pkShiftID From tbl_VERSLocationShift Where pkShiftID = @@IDENTITY"
            Dim drSingleRecord As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, cparms)
            If drSingleRecord.Read() Then
                ' Copying the new key here is what lets SetShiftDays below attach the weekday rows
                ' to the inserted shift rather than to the old ShiftID.
                _intShiftID = CType(drSingleRecord("pkShiftID"), Integer)
            End If
            drSingleRecord.Close()
            drSingleRecord = Nothing
        End If

        ' Runs on both paths, so each save also replaces the weekday rows with the current
        ' Weekdays list.
        SetShiftDays()
    End Function

    ''' <summary>
    ''' Returns True only when a row matches both ShiftID and LocationID. A shift that exists under
    ''' another location counts as absent.
    ''' </summary>
    Public Function LocationShiftExists() As Boolean
        Dim blnExists As Boolean = False

        strSQL = "Select pkShiftID From tbl_VERSLocationShift  Where pkShiftID = " & _intShiftID & " And fkLocationID = " & _intLocationID
        Dim drSingleRecord As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If drSingleRecord.Read() Then
            blnExists = True
        End If
        drSingleRecord.Close()
        drSingleRecord = Nothing

        Return (blnExists)

    End Function

    ''' <summary>
    ''' Sets IsCoordinatorShift to 0 on every shift of the current location, including the one being
    ''' saved.
    ''' </summary>
    Public Function ClearCoordinatorShift()
        Dim intRows As Integer
        strSQL = "Update tbl_VERSLocationShift Set IsCoordinatorShift = 0  Where fkLocationID = " & _intLocationID
        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.text, strSQL)
    End Function
#End Region

End Class
