' Loads and saves one row of tbl_VERSRoster, keyed by RosterID. GetRosterInfo fills LocationID,
' RosterName, StartDate and EndDate from the stored row and reports whether it was found.
' SetRosterInfo calls RosterExist to decide between an UPDATE and an INSERT, then runs whichever
' statement it built through one shared ExecuteNonQuery call. Each method passes the ERSDSN
' connection string to SqlHelper and keeps its statement in the shared strSQL field.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration

Public Class RosterDetails

#Region "Variables"

    Private _intRosterID As Integer

    Private _intLocationID As Integer

    ''' <summary>
    ''' Starts as an empty string, so RosterName is not Nothing on a fresh object.
    ''' </summary>
    Private _strRosterName As String = ""

    Private _datStartDate As DateTime

    Private _datEndDate As DateTime

    Private intRegion As Integer = CType(ConfigurationSettings.AppSettings("Region"), Integer)

    Private strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")

    Private strSQL As String

#End Region

#Region "Properties"

    Public Property RosterID() As Integer
        Get
            Return (_intRosterID)
        End Get
        Set(ByVal Value As Integer)
            _intRosterID = Value
        End Set
    End Property

    Public Property LocationID() As Integer
        Get
            Return (_intLocationID)
        End Get
        Set(ByVal Value As Integer)
            _intLocationID = Value
        End Set
    End Property

    Public Property RosterName() As String
        Get
            Return (_strRosterName)
        End Get
        Set(ByVal Value As String)
            _strRosterName = Value
        End Set
    End Property

    Public Property StartDate() As DateTime
        Get
            Return (_datStartDate)
        End Get
        Set(ByVal Value As DateTime)
            _datStartDate = Value
        End Set
    End Property

    Public Property EndDate() As DateTime
        Get
            Return (_datEndDate)
        End Get
        Set(ByVal Value As DateTime)
            _datEndDate = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True when the RosterID row exists. A missing row or a NULL column leaves the
    ''' matching field as it was.
    ''' </summary>
    Public Function GetRosterInfo() As Boolean
        Dim blnExists As Boolean = False

        strSQL = "Select * From tbl_VERSRoster Where pkRosterID = " & _intRosterID
        Dim drSingleRecord As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If drSingleRecord.Read() Then
            blnExists = True
            If Not IsDBNull(drSingleRecord("fkLocationID")) Then
                _intLocationID = CType(drSingleRecord("fkLocationID"), Integer)
            End If
            If Not IsDBNull(drSingleRecord("RosterName")) Then
                _strRosterName = CType(drSingleRecord("RosterName"), String)
            End If
            If Not IsDBNull(drSingleRecord("StartDate")) Then
                _datStartDate = CType(drSingleRecord("StartDate"), DateTime)
            End If
            If Not IsDBNull(drSingleRecord("EndDate")) Then
                _datEndDate = CType(drSingleRecord("EndDate"), DateTime)
            End If
        End If
        drSingleRecord.Close()
        drSingleRecord = Nothing

        Return (blnExists)
    End Function

    Public Function SetRosterInfo()
        Dim intRows As Integer
        Dim cParms() As SqlParameter

        ' Updating when RosterExist finds the key and inserting otherwise makes repeated saves of
        ' the same RosterID rewrite one row.
        If RosterExist() Then
            cParms = New SqlParameter(4) {}

            cparms(0) = New SqlParameter("@fkLocationID", SqlDbType.Int, 4, "fkLocationID")
            cparms(0).Value = _intLocationID

            cparms(1) = New SqlParameter("@RosterName", SqlDbType.VarChar, 255, "RosterName")
            cparms(1).Value = _strRosterName

            ' SmallDateTime is SQL Server's minute-precision type, so any seconds in StartDate and
            ' EndDate are not kept.
            cparms(2) = New SqlParameter("@StartDate", SqlDbType.SmallDateTime, 4, "StartDate")
            cparms(2).Value = _datStartDate

            cparms(3) = New SqlParameter("@EndDate", SqlDbType.SmallDateTime, 4, "EndDate")
            cparms(3).Value = _datEndDate

            cparms(4) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            ' The value is a formatted string with a 12-hour clock and an AM/PM marker, so 14:05
            ' becomes "02:05:00 PM". It is converted when sent as the DateTime parameter.
            cparms(4).Value = Format(Now(), "yyyy/MM/dd hh:mm:ss tt")

            ' RosterID is placed directly in the SQL text, and the other values travel as
            ' parameters.
            strSQL = "Update tbl_VERSRoster Set fkLocationID = @fkLocationID, RosterName = @RosterName, StartDate = @StartDate, EndDate = @EndDate, LastUpdated = @LastUpdated  Where pkRosterID = " & _intRosterID
        Else
            ' The insert adds DateEntered and an Archive flag to the columns used by the update,
            ' giving seven parameters.
            cParms = New SqlParameter(6) {}
            Dim strColumns, strRowData As String

            cparms(0) = New SqlParameter("@fkLocationID", SqlDbType.Int, 4, "fkLocationID")
            cparms(0).Value = _intLocationID

            cparms(1) = New SqlParameter("@RosterName", SqlDbType.VarChar, 255, "RosterName")
            cparms(1).Value = _strRosterName

            cparms(2) = New SqlParameter("@StartDate", SqlDbType.SmallDateTime, 4, "StartDate")
            cparms(2).Value = _datStartDate

            cparms(3) = New SqlParameter("@EndDate", SqlDbType.SmallDateTime, 4, "EndDate")
            cparms(3).Value = _datEndDate

            cparms(4) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            cparms(4).Value = Format(Now(), "yyyy/MM/dd hh:mm:ss tt")

            cparms(5) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            cparms(5).Value = Format(Now(), "yyyy/MM/dd hh:mm:ss tt")

            cparms(6) = New SqlParameter("@Archive", SqlDbType.Bit, 1, "Archive")
            ' New rosters are always stored with Archive set to False. The update path never
            ' changes Archive.
            cparms(6).Value = False

            strColumns = "(fkLocationID, RosterName, StartDate, EndDate, DateEntered, LastUpdated, Archive)"
            strRowData = "(@fkLocationID, @RosterName, @StartDate, @EndDate, @DateEntered, @LastUpdated, @Archive)"

            ' The key assigned by the database is not read back, so RosterID keeps its prior value
            ' after an insert.
            strSQL = "Insert Into tbl_VERSRoster " & strColumns & " Values " & strRowData
        End If

        ' Both branches leave strSQL and cParms ready, so one execution serves the update and the
        ' insert alike.
        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.text, strSQL, cparms)
    End Function

    Public Function RosterExist() As Boolean
        Dim blnExists As Boolean = False

        strSQL = "Select pkRosterID From tbl_VERSRoster  Where pkRosterID = " & _intRosterID
        Dim drSingleRecord As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If drSingleRecord.Read() Then
            blnExists = True
        End If
        drSingleRecord.Close()
        drSingleRecord = nothing

        Return (blnExists)

    End Function
#End Region

End Class
