Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' One stored report in tbl_Reports, keyed by ID. ID must be set before GetReportDetails or
''' SetReportDetails is called.
''' </summary>
Public Class ReportDetails

#Region "Variables"

    ''' <summary>
    ''' Key concatenated as integer text into the WHERE clause of every query both methods build, so
    ''' ID 42 yields "WHERE ReportID = 42"; neither method assigns it.
    ''' </summary>
    Private intID As Integer

    ''' <summary>
    ''' Written as an unquoted numeric literal; a NULL Security column reads back as 0.
    ''' </summary>
    Private intSecurity As Integer

    Private strName As String

    Private strDescription As String

    Private strReport As String

    ''' <summary>
    ''' Stored as the literal 1 or 0 rather than a quoted value; a NULL Status column reads back as
    ''' False.
    ''' </summary>
    Private blnStatus As Boolean

    ''' <summary>
    ''' Filled only by GetReportDetails; SetReportDetails never writes this field's value, stamping
    ''' the current time on insert instead.
    ''' </summary>
    Private datDateEntered As DateTime

    ''' <summary>
    ''' Like DateEntered, only read from the database; SetReportDetails writes the current time to
    ''' the column on both insert and update, whatever this holds.
    ''' </summary>
    Private datLastUpdated As DateTime

#End Region

#Region "Properties"

    Public Property ID() As Integer
        Get
            Return (intID)
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set
    End Property

    Public Property Security() As Integer
        Get
            Return (intSecurity)
        End Get
        Set(ByVal Value As Integer)
            intSecurity = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return (strName)
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return (strDescription)
        End Get
        Set(ByVal Value As String)
            strDescription = Value
        End Set
    End Property

    Public Property Report() As String
        Get
            Return (strReport)
        End Get
        Set(ByVal Value As String)
            strReport = Value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return (blnStatus)
        End Get
        Set(ByVal Value As Boolean)
            blnStatus = Value
        End Set
    End Property

    Public Property DateEntered() As DateTime
        Get
            Return (datDateEntered)
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set
    End Property

    Public Property LastUpdated() As DateTime
        Get
            Return (datLastUpdated)
        End Get
        Set(ByVal Value As DateTime)
            datLastUpdated = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True when the row exists. When it does not, the fields keep their values. NULL
    ''' columns reset the field to an empty or default value.
    ''' </summary>
    Public Function GetReportDetails() As Boolean
        Dim drReaderSingle As SqlDataReader
        Dim blnExists As Boolean
        Dim strSQL As String
        Dim strConnect As String

        ' The connection string comes from the ERSDSN application setting; each method reads it
        ' again on every call.
        strConnect = ConfigurationSettings.AppSettings("ERSDSN")

        blnExists = False
        ' The column list names exactly the columns read below, one for each field this method can
        ' fill.
        strSQL = "SELECT ReportID, DateEntered, LastUpdated, ReportName, Description, Report, Security, Status FROM tbl_Reports WHERE ReportID = " & intID.ToString
        drReaderSingle = SqlHelper.ExecuteReader(strConnect, CommandType.text, strSQL)
        ' Only the first row returned is read, and any other rows are ignored.
        If drReaderSingle.Read() Then
            blnExists = True
            ' Each column is tested for DBNull before its cast because casting DBNull.Value to
            ' DateTime throws; the other columns follow the same pattern, with a fixed default in
            ' each Else.
            If Not IsDBNull(drReaderSingle("DateEntered")) Then
                datDateEntered = CType(drReaderSingle("DateEntered"), DateTime)
            Else
                ' Nothing converted to Date gives the DateTime default, DateTime.MinValue.
                datDateEntered = CType(Nothing, Date)
            End If
            If Not IsDBNull(drReaderSingle("LastUpdated")) Then
                datLastUpdated = CType(drReaderSingle("LastUpdated"), DateTime)
            Else
                datLastUpdated = CType(Nothing, Date)
            End If
            If Not IsDBNull(drReaderSingle("ReportName")) Then
                strName = CType(drReaderSingle("ReportName"), String)
            Else
                strName = ""
            End If
            If Not IsDBNull(drReaderSingle("Description")) Then
                strDescription = CType(drReaderSingle("Description"), String)
            Else
                strDescription = ""
            End If
            If Not IsDBNull(drReaderSingle("Report")) Then
                strReport = CType(drReaderSingle("Report"), String)
            Else
                strReport = ""
            End If
            If Not IsDBNull(drReaderSingle("Security")) Then
                intSecurity = CType(drReaderSingle("Security"), Integer)
            Else
                intSecurity = 0
            End If
            If Not IsDBNull(drReaderSingle("Status")) Then
                blnStatus = CType(drReaderSingle("Status"), Boolean)
            Else
                blnStatus = False
            End If
        End If
        ' The reader is closed on both the found and not-found paths so its connection is not left
        ' open before returning.
        drReaderSingle.Close()
        drReaderSingle = Nothing

        Return (blnExists)
    End Function

    ''' <summary>
    ''' Returns True when an existing row was updated and False when a new row was inserted. The new
    ''' ReportID is not read back, so ID is unchanged after an insert.
    ''' </summary>
    Public Function SetReportDetails() As Boolean
        Dim drReaderSingle As SqlDataReader
        Dim blnExists As Boolean
        Dim strSQL As String
        Dim strConnect As String
        Dim strRowData As String
        Dim strColumns As String
        Dim intRows As Integer

        strConnect = ConfigurationSettings.AppSettings("ERSDSN")

        blnExists = False
        ' This lookup alone decides between INSERT and UPDATE; it runs as its own command,
        ' separate from the write that follows.
        strSQL = "SELECT ReportID FROM tbl_Reports WHERE ReportID = " & intID.ToString
        drReaderSingle = SqlHelper.ExecuteReader(strConnect, CommandType.text, strSQL)
        If drReaderSingle.Read() Then
            blnExists = True
        End If
        drReaderSingle.Close()
        drReaderSingle = Nothing

        If Not blnExists Then
            ' ReportID is absent from the column list, so the inserted row's key comes from the
            ' database, not from ID.
            strColumns = "(ReportName, DateEntered, LastUpdated, Description, Report, Security, Status)"
            ' Single quotes are doubled so each value stays inside its literal: it's becomes
            ' 'it''s'. DateEntered is written only here, on insert.
            strRowData = "('" & Replace(strName, "'", "''") & "', '" & Now().ToString("s") & "', '" & Now().ToString("s") & "', '" & Replace(strDescription, "'", "''") & "', '" & Replace(strReport, "'", "''") & "', " & intSecurity.ToString & ", "
            ' The bit column receives the literal 1 or 0.
            If blnStatus Then
                strRowData &= "1"
            Else
                strRowData &= "0"
            End If
            ' Security precedes the status without quotes since both are numeric; this closes the
            ' VALUES tuple.
            strRowData &= ")"
            ' With Name "A", empty Description and Report, Security 2 and Status True this gives
            ' VALUES ('A', '<now>', '<now>', '', '', 2, 1), where the "s" format writes the local
            ' time as a sortable ISO 8601 string with no fraction or offset.
            strSQL = "INSERT INTO tbl_Reports " & strColumns & " VALUES " & strRowData
        Else
            ' The update leaves DateEntered unchanged.
            strSQL = "UPDATE tbl_Reports Set ReportName = '" & Replace(strName, "'", "''") & "', LastUpdated = '" & Now().ToString("s") & "', Description = '" & Replace(strDescription, "'", "''") & "', Report = '" & Replace(strReport, "'", "''") & "', Security = " & intSecurity.ToString & ", "
            ' Status is appended last so the WHERE clause can follow it directly without a
            ' trailing comma.
            If blnStatus Then
                strSQL &= "Status = 1"
            Else
                strSQL &= "Status = 0"
            End If
            ' The update targets the same key the existence check found, so exactly the row seen
            ' above is rewritten.
            strSQL &= " WHERE ReportID = " & intID.ToString
        End If

        ' The value returned comes only from the earlier existence check, not from the number of
        ' rows this command reports.
        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.text, strSQL)
        Return (blnExists)
    End Function

#End Region

End Class
