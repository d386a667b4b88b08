Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Loads and saves one row of the absence type table, keyed by AbsenceTypeID, and holds that row's
''' name in AbsenceType. Get_AbsenceInfo reads the row by ID and copies its name into the object.
''' Set_AbsenceInfo calls Get_AbsenceInfo first to choose between update and insert, so the ID must
''' be set before either call. Each method opens its own connection through SqlHelper, using the
''' connection string read from configuration when the object is created.
''' </summary>
Public Class RosterLocation

    Private _intAbsenceTypeID As Integer
    Private _strAbsenceType As String = ""
    Private intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' Connection string from the ERSDSN app setting; every query in the class uses it.
    ''' </summary>
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")

    ''' <summary>
    ''' Shared by both methods, and each call overwrites it before running its statement.
    ''' </summary>
    Private strSQL As String 'define query for retrieving information

    Public Property AbsenceTypeID() As Integer
        Get
            Return _intAbsenceTypeID
        End Get
        Set(ByVal Value As Integer)
            _intAbsenceTypeID = Value
        End Set
    End Property

    Public Property AbsenceType() As String
        Get
            Return _strAbsenceType
        End Get
        Set(ByVal Value As String)
            _strAbsenceType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a row with the current ID exists. On a hit it replaces AbsenceType with
    ''' the stored name unless that column is null; on a miss it leaves every field as it was.
    ''' </summary>
    Public Function Get_AbsenceInfo() As Boolean
        'This function retrieves a record from the AbsenceType table 
        Dim blnFound As Boolean = False

        'build query
        strSQL = "Select * From tbl_VERSAbsenceType Where pkAbsenceTypeID = " & _intAbsenceTypeID

        'Get a datareader
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        'Read the record
        If dr.Read Then
            blnFound = True

            If Not IsDBNull(dr.Item("AbsenceType")) Then _strAbsenceType = dr.Item("AbsenceType")

        End If
        'Close the connection
        dr.Close()
        dr = Nothing

        Return blnFound
    End Function

    ''' <summary>
    ''' Writes AbsenceType to the row with the current ID. When Get_AbsenceInfo finds the row, the
    ''' name and LastUpdated are updated; otherwise a new row is inserted with no ID column listed,
    ''' and AbsenceTypeID on the object stays as it was.
    ''' </summary>
    Public Function Set_AbsenceInfo()
        'This function updates or inserts a record in the AbsenceType table
        Dim params() As SqlParameter
        Dim i As Integer
        'keep the caller's name: the check below reloads the stored one
        Dim strNewAbsenceType As String = _strAbsenceType

        If Get_AbsenceInfo() Then 'record already in database, so update
            ' Without this step the update would write the stored name back unchanged.
            _strAbsenceType = strNewAbsenceType

            ReDim params(1)
            params(0) = New SqlClient.SqlParameter("@AbsenceType", SqlDbType.NVarChar, 255, "AbsenceType")
            params(0).Value = _strAbsenceType
            params(1) = New SqlClient.SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            ' Sent as text in year/month/day 12-hour form, so 14:05:09 becomes 02:05:09 PM.
            params(1).Value = Format(System.DateTime.Now, "yyyy/MM/dd hh:mm:ss tt")

            strSQL = "Update tbl_VERSAbsenceType " & _
                        "Set AbsenceType = @AbsenceType, LastUpdated = @LastUpdated  " & _
                        "Where pkAbsenceTypeID = " & _intAbsenceTypeID

        Else 'record not in database, so insert 


            ' On a miss the name still holds the caller's value, because Get_AbsenceInfo changes
            ' nothing. DateEntered and LastUpdated get the same format but come from two separate
            ' reads of Now.
            ReDim params(2)
            params(0) = New SqlClient.SqlParameter("@AbsenceType", SqlDbType.NVarChar, 255, "AbsenceType")
            params(0).Value = _strAbsenceType
            params(1) = New SqlClient.SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            params(1).Value = Format(Now(), "yyyy/MM/dd hh:mm:ss tt")
            params(2) = New SqlClient.SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            params(2).Value = Format(Now(), "yyyy/MM/dd hh:mm:ss tt")

            Dim strFields As String = "(AbsenceType, DateEntered, LastUpdated)"
            Dim strValues As String = "(@AbsenceType, @DateEntered, @LastUpdated)"

            strSQL = "Insert Into tbl_VERSAbsenceType " _
                & strFields & " Values " & strValues

        End If

        ' Exactly one statement runs, and the parameter array built above matches that statement's
        ' placeholders.
        i = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, params)
    End Function

End Class
