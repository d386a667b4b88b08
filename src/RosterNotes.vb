Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Keeps the note text for one roster, week number and weekday, stored as a row of the notes table
''' keyed by those three values. GetRosterNotes loads the text into Notes, and RosterNotesExists
''' only tests whether the row is there. SaveRosterNotes uses that test to update, delete or insert.
''' An empty Notes string stands for no row: saving it deletes an existing row and skips inserting a
''' new one. All three keys must be set before any call, because every query builds its filter from
''' them.
''' </summary>
Public Class RosterNotes
    Private _intRosterID As Integer
    Private _intWeekdayID As Integer
    Private _intWeekNum As Integer
    ''' <summary>
    ''' Starts empty, so saving a new object without setting Notes writes nothing to the table.
    ''' </summary>
    Private _strNotes As String = ""

    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")

    Private strSQL As String 'define query for retrieving information

    Public Property RosterID() As Integer
        Get
            Return _intRosterID
        End Get
        Set(ByVal Value As Integer)
            _intRosterID = Value
        End Set
    End Property

    Public Property WeekdayID() As Integer
        Get
            Return _intWeekdayID
        End Get
        Set(ByVal Value As Integer)
            _intWeekdayID = Value
        End Set
    End Property

    Public Property WeekNum() As Integer
        Get
            Return _intWeekNum
        End Get
        Set(ByVal Value As Integer)
            _intWeekNum = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(ByVal Value As String)
            _strNotes = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True and copies the stored text into Notes when a matching row exists. On a miss
    ''' Notes keeps its earlier value, so an object reused for another day can still hold the old
    ''' text.
    ''' </summary>
    Public Function GetRosterNotes() As Boolean
        'This function retrieves a record from the notes table 
        Dim blnFound As Boolean = False

        'build query
        strSQL = "Select * From tbl_VERSNotes Where fkRosterID = " & _intRosterID & " And WeekNum = " & _intWeekNum & " And WeekDayID = " & _intWeekdayID

        'Get a datareader
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        'Read the record
        If dr.Read Then
            _strNotes = dr.Item("Notes")
            blnFound = True
        End If
        'Close the connection
        dr.Close()
        dr = Nothing

        Return blnFound
    End Function

    ''' <summary>
    ''' Checks for the row first, then picks one statement: update when text is present, delete when
    ''' Notes is empty, or insert when there is no row and the text is not empty. For example, an
    ''' existing row saved with Notes = "" is deleted, while a missing row saved with "" leaves the
    ''' table unchanged.
    ''' </summary>
    Public Function SaveRosterNotes()
        Dim params() As SqlParameter
        Dim i As Integer
        'This function updates, deletes or inserts a record in the notes table

        If RosterNotesExists() Then 'record already in database, so update


            ReDim params(1)
            ' NText at the largest size the type allows, so the parameter does not cut long notes
            ' short.
            params(0) = New SqlClient.SqlParameter("@Notes", SqlDbType.NText, 1073741823, "Notes")
            params(0).Value = _strNotes
            params(1) = New SqlClient.SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            params(1).Value = Format(System.DateTime.Now, "yyyy/MM/dd hh:mm:ss tt")


            strSQL = "Update tbl_VERSNotes " & _
                        "Set Notes = @Notes, LastUpdated = @LastUpdated  " & _
                        "Where fkRosterID = " & _intRosterID & " And WeekDayID = " & _
                            _intWeekdayID & " And WeekNum = " & _intWeekNum

            'check to see if empty notes. if so delete row
            If _strNotes = "" Then
                ' Replaces the update built above. The two parameters are still passed, but the
                ' delete statement does not refer to them.
                strSQL = "Delete From tbl_VERSNotes " & _
                            " Where fkRosterID = " & _intRosterID & " And WeekDayID = " & _
                            _intWeekdayID & " And WeekNum = " & _intWeekNum
            End If

            i = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, params)
        Else 'record not in database, so insert 
            ' The insert takes the three key columns from the properties, so the new row matches
            ' what RosterNotesExists and GetRosterNotes look up later.
            ReDim params(5)
            params(0) = New SqlClient.SqlParameter("@fkRosterID", SqlDbType.Int, 4, "fkRosterID")
            params(0).Value = _intRosterID
            params(1) = New SqlClient.SqlParameter("@WeekDayID", SqlDbType.Int, 4, "WeekDayID")
            params(1).Value = _intWeekdayID
            params(2) = New SqlClient.SqlParameter("@WeekNum", SqlDbType.Int, 4, "WeekNum")
            params(2).Value = _intWeekNum
            params(3) = New SqlClient.SqlParameter("@Notes", SqlDbType.NText, 1073741823, "Notes")
            params(3).Value = _strNotes
            params(4) = New SqlClient.SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            params(4).Value = Format(System.DateTime.Now, "yyyy/MM/dd hh:mm:ss tt")
            params(5) = New SqlClient.SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            params(5).Value = Format(System.DateTime.Now, "yyyy/MM/dd hh:mm:ss tt")

            Dim strFields As String = "(fkRosterID, WeekDayID, WeekNum, Notes, DateEntered, LastUpdated)"
            Dim strValues As String = "(@fkRosterID, @WeekDayID, @WeekNum, @Notes, @DateEntered, @LastUpdated)"

            strSQL = "Insert Into tbl_VERSNotes " _
                & strFields & " Values " & strValues

            ' Skips the insert for empty text, which keeps the rule that a blank note has no row.
            If Not _strNotes = "" Then
                i = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, params)
            End If

        End If
    End Function

    ''' <summary>
    ''' Uses the same filter as GetRosterNotes but changes no field. That is why SaveRosterNotes
    ''' calls it: the unsaved Notes text must survive the check.
    ''' </summary>
    Public Function RosterNotesExists() As Boolean
        Dim blnExists As Boolean = False
        'build query
        strSQL = "Select * From tbl_VERSNotes Where fkRosterID = " & _intRosterID & _
                        " And WeekNum = " & _intWeekNum & _
                        " And WeekDayID = " & _intWeekdayID

        'Get a datareader
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        'Read the record
        If dr.Read Then
            blnExists = True
        End If
        'Close the connection
        dr.Close()
        dr = Nothing

        Return blnExists
    End Function
End Class
