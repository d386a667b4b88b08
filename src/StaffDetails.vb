' Loads, saves and links one staff member's record in tbl_VERSStaffMember, holding its columns in
' private fields exposed through plain properties. Set StaffID and call Get_StaffDetails to fill
' the fields, or fill them and call Set_StaffDetails, which updates an existing row or inserts a
' new one and picks up the generated key. SetStaffLocations then replaces the member's rows in
' tbl_VERSLocationStaff using that StaffID, so a new member must be saved before locations are
' set. Every query goes through SqlHelper with the connection string from the ERSDSN app setting,
' and all methods share the strSQL field for their command text.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class StaffDetails
    Private _intStaffID As Integer
    Private _intContactID As Integer
    ''' <summary>
    ''' String fields start empty rather than Nothing, so a nullable column left NULL on load keeps
    ''' "" here and is written back as an empty string on save.
    ''' </summary>
    Private _strEmployeeID As String = ""
    Private _strFirstName As String = ""
    Private _strLastName As String = ""
    Private _intAccessLevel As Integer
    Private _blnIsSupervisor As Boolean
    Private _blnIsCoordinator As Boolean
    Private _blnCasual As Boolean
    Private _blnCashTrained As Boolean
    Private _dblFTE As Double
    Private _strNotes As String = ""
    Dim intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' Connection string read once per instance from app settings and passed to every SqlHelper
    ''' call in the class.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Shared command text field reused by each method; every call overwrites it, so after a method
    ''' returns it holds only the last query that method ran.
    ''' </summary>
    Dim strSQL As String
    Public Property StaffID() As Integer
        Get
            Return _intStaffID
        End Get
        Set(ByVal Value As Integer)
            _intStaffID = Value
        End Set
    End Property
    Public Property ContactID() As Integer
        Get
            Return _intContactID
        End Get
        Set(ByVal Value As Integer)
            _intContactID = Value
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            Return _strEmployeeID
        End Get
        Set(ByVal Value As String)
            _strEmployeeID = Value
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return _strFirstName
        End Get
        Set(ByVal Value As String)
            _strFirstName = Value
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return _strLastName
        End Get
        Set(ByVal Value As String)
            _strLastName = Value
        End Set
    End Property
    Public Property AccessLevel() As Integer
        Get
            Return _intAccessLevel
        End Get
        Set(ByVal Value As Integer)
            _intAccessLevel = Value
        End Set
    End Property
    Public Property IsSupervisor() As Boolean
        Get
            Return _blnIsSupervisor
        End Get
        Set(ByVal Value As Boolean)
            _blnIsSupervisor = Value
        End Set
    End Property
    Public Property IsCoordinator() As Boolean
        Get
            Return _blnIsCoordinator
        End Get
        Set(ByVal Value As Boolean)
            _blnIsCoordinator = Value
        End Set
    End Property
    Public Property Casual() As Boolean
        Get
            Return _blnCasual
        End Get
        Set(ByVal Value As Boolean)
            _blnCasual = Value
        End Set
    End Property
    Public Property CashTrained() As Boolean
        Get
            Return _blnCashTrained
        End Get
        Set(ByVal Value As Boolean)
            _blnCashTrained = Value
        End Set
    End Property
    Public Property StaffFTE() As Double
        Get
            Return _dblFTE
        End Get
        Set(ByVal Value As Double)
            _dblFTE = Value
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
    ''' Loads the row whose key matches StaffID, skipping archived rows, and returns True only when
    ''' one is found; on False every field is left as it was before the call.
    ''' </summary>
    Public Function Get_StaffDetails() As Boolean
        Dim blnReturn As Boolean = False
        strSQL = "Select * From tbl_VERSStaffMember  Where pkStaffID = " & _intStaffID & " And Archive = 0"
        Dim DR As SqlDataReader
        DR = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If DR.Read Then
            blnReturn = True
            ' These four columns are assigned without a DBNull check, so they must hold values in
            ' any row read here.
            _intContactID = DR("fkContactID")
            _strFirstName = DR("FirstName")
            _strLastName = DR("LastName")
            _intAccessLevel = DR("AccessLevel")
            ' Nullable columns are copied only when present; a NULL leaves the field at its
            ' current value, which is the initial default or whatever an earlier load or setter
            ' put there.
            If IsDBNull(DR("EmployeeID")) = False Then _strEmployeeID = DR("EmployeeID")
            If IsDBNull(DR("IsSupervisor")) = False Then _blnIsSupervisor = DR("IsSupervisor")
            If IsDBNull(DR("IsCoordinator")) = False Then _blnIsCoordinator = DR("IsCoordinator")
            If IsDBNull(DR("Casual")) = False Then _blnCasual = DR("Casual")
            If IsDBNull(DR("CashTrained")) = False Then _blnCashTrained = DR("CashTrained")
            If IsDBNull(DR("FTE")) = False Then _dblFTE = DR("FTE")
            If IsDBNull(DR("Notes")) = False Then _strNotes = DR("Notes")
        End If
        ' The reader is closed on both the found and not-found paths before the result is
        ' returned.
        DR.Close()
        DR = Nothing
        Return blnReturn
    End Function
    ''' <summary>
    ''' Saves the fields as an update when StaffExists finds the key and as an insert otherwise, and
    ''' returns no value. StaffExists ignores the Archive flag, so an archived row is updated in
    ''' place rather than duplicated.
    ''' </summary>
    Public Function Set_StaffDetails()
        If StaffExists() = True Then
            ' Array bound 10 gives eleven parameters, one per column in the SET list; fkContactID,
            ' Archive and DateEntered are not changed by an update.
            Dim objParams(10) As SqlParameter
            objParams(0) = New SqlParameter("@FirstName", SqlDbType.NVarChar, 255, "FirstName")
            objParams(0).Value = _strFirstName
            objParams(1) = New SqlParameter("@LastName", SqlDbType.NVarChar, 255, "LastName")
            objParams(1).Value = _strLastName
            objParams(2) = New SqlParameter("@AccessLevel", SqlDbType.Int, 4, "AccessLevel")
            objParams(2).Value = _intAccessLevel
            objParams(3) = New SqlParameter("@IsSupervisor", SqlDbType.Bit, 1, "IsSupervisor")
            objParams(3).Value = _blnIsSupervisor
            objParams(4) = New SqlParameter("@IsCoordinator", SqlDbType.Bit, 1, "IsCoordinator")
            objParams(4).Value = _blnIsCoordinator
            objParams(5) = New SqlParameter("@Casual", SqlDbType.Bit, 1, "Casual")
            objParams(5).Value = _blnCasual
            objParams(6) = New SqlParameter("@CashTrained", SqlDbType.Bit, 1, "CashTrained")
            objParams(6).Value = _blnCashTrained
            objParams(7) = New SqlParameter("@FTE", SqlDbType.Float, 8, "FTE")
            objParams(7).Value = _dblFTE
            ' 1073741823 is the largest length an NText value can hold, so the parameter size does
            ' not cut notes short.
            objParams(8) = New SqlParameter("@Notes", SqlDbType.NText, 1073741823, "Notes")
            objParams(8).Value = _strNotes
            objParams(9) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            ' LastUpdated takes the clock of the machine running this code, not the database
            ' server's time.
            objParams(9).Value = Now()
            objParams(10) = New SqlParameter("@EmployeeID", SqlDbType.NVarChar, 50, "EmployeeID")
            objParams(10).Value = _strEmployeeID
            ' The WHERE clause uses the current StaffID, so the row changed is the one StaffExists
            ' just found.
            strSQL = "Update tbl_VERSStaffMember Set FirstName = @FirstName, LastName = @LastName, AccessLevel = @AccessLevel, IsSupervisor = @IsSupervisor, IsCoordinator = @IsCoordinator, Casual = @Casual, CashTrained = @CashTrained, FTE = @FTE, Notes = @Notes, LastUpdated = @LastUpdated, EmployeeID = @EmployeeID  Where pkStaffID = " & _intStaffID
            Dim intResult As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, objParams)
        Else
            ' Bound 13 gives fourteen parameters for a new row; Archive starts False so
            ' Get_StaffDetails can find the row, and DateEntered and LastUpdated both take the
            ' current time.
            Dim objParams(13) As SqlParameter
            objParams(0) = New SqlParameter("@fkContactID", SqlDbType.Int, 4, "fkContactID")
            objParams(0).Value = _intContactID
            objParams(1) = New SqlParameter("@FirstName", SqlDbType.NVarChar, 255, "FirstName")
            objParams(1).Value = _strFirstName
            objParams(2) = New SqlParameter("@LastName", SqlDbType.NVarChar, 255, "LastName")
            objParams(2).Value = _strLastName
            objParams(3) = New SqlParameter("@AccessLevel", SqlDbType.Int, 4, "AccessLevel")
            objParams(3).Value = _intAccessLevel
            objParams(4) = New SqlParameter("@IsSupervisor", SqlDbType.Bit, 1, "IsSupervisor")
            objParams(4).Value = _blnIsSupervisor
            objParams(5) = New SqlParameter("@IsCoordinator", SqlDbType.Bit, 1, "IsCoordinator")
            objParams(5).Value = _blnIsCoordinator
            objParams(6) = New SqlParameter("@Casual", SqlDbType.Bit, 1, "Casual")
            objParams(6).Value = _blnCasual
            objParams(7) = New SqlParameter("@CashTrained", SqlDbType.Bit, 1, "CashTrained")
            objParams(7).Value = _blnCashTrained
            objParams(8) = New SqlParameter("@FTE", SqlDbType.Float, 8, "FTE")
            objParams(8).Value = _dblFTE
            objParams(9) = New SqlParameter("@Notes", SqlDbType.NText, 1073741823, "Notes")
            objParams(9).Value = _strNotes
            objParams(10) = New SqlParameter("@Archive", SqlDbType.Bit, 1, "Archive")
            objParams(10).Value = False
            objParams(11) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            objParams(11).Value = Now()
            objParams(12) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            objParams(12).Value = Now()
            objParams(13) = New SqlParameter("@EmployeeID", SqlDbType.NVarChar, 50, "EmployeeID")
            objParams(13).Value = _strEmployeeID
            Dim strFields As String = "(fkContactID, FirstName, LastName, AccessLevel, IsSupervisor, IsCoordinator, Casual, CashTrained, FTE, Notes, Archive, DateEntered, LastUpdated, EmployeeID)"
            Dim strValues As String = "(@fkContactID, @FirstName, @LastName, @AccessLevel, @IsSupervisor, @IsCoordinator, @Casual, @CashTrained, @FTE, @Notes, @Archive, @DateEntered, @LastUpdated, @EmployeeID)"
            ' The batch inserts and then selects the new key through @@IDENTITY, so the reader's
            ' single row carries the generated pkStaffID.
            strSQL = "Insert Into tbl_VERSStaffMember " & strFields & " Values " & strValues & ";Select pkStaffID From tbl_VERSStaffMember Where pkStaffID = @@IDENTITY"
            Dim DR As SqlDataReader
            DR = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, objParams)
            If DR.Read Then
                ' Storing the new key lets SetStaffLocations and later saves on this object target
                ' the inserted row; the next Set_StaffDetails call on this object takes the update
                ' path.
                _intStaffID = DR("pkStaffID")
            End If
            DR.Close()
            DR = Nothing
        End If
    End Function
    ''' <summary>
    ''' LocationList is a comma-separated list of location IDs and LocationHome the one to flag as
    ''' default. For "3,7,9" with LocationHome 7 the old rows are removed and three rows are
    ''' inserted, with IsDefault 1 only on location 7.
    ''' </summary>
    Public Function SetStaffLocations(ByVal LocationList As String, ByVal LocationHome As Integer)
        ' Delete existing records for the staff member
        ' this is necessary so the 'Add' routine is always a new 'Add' and the 'Modify' is always a delete and then an add, 
        ' so you get rid of dud records. Or if you add a location that is a home location delete the record where the location was previously a home location
        Dim intResult As Integer
        ' Uses the current StaffID, so for a new member Set_StaffDetails must have run first to
        ' set it.
        strSQL = "Delete From tbl_VERSLocationStaff Where fkStaffID = " & _intStaffID
        intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
        Dim strFields As String = "(fkStaffID, fkLocationID, IsDefault)"
        Dim strValues As String
        ' An empty list splits to one empty item and takes the single-item branch, which like
        ' the loop skips a blank or non-numeric item.
        Dim saList() As String = Split(LocationList, ",")
        Dim i As Integer
        Dim intHome As Integer = 0
        ' Loop through the list of array items and add the following record to the database - replace Null LocationID with value from array
        If UBound(saList) > 0 Then
            For i = 0 To UBound(saList)
                If IsNumeric(saList(i)) = True Then
                    ' Reset for every item so only the item equal to LocationHome gets 1; if that
                    ' ID appears twice in the list, two default rows are inserted.
                    intHome = 0
                    If CInt(saList(i)) = LocationHome Then
                        intHome = 1
                    End If
                    strValues = "(" & _intStaffID & ", " & CInt(saList(i)) & ", " & intHome & ")"
                    strSQL = "Insert Into tbl_VERSLocationStaff " & strFields & " Values " & strValues
                    intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
                End If
            Next
        ElseIf IsNumeric(LocationList) Then
            ' intHome is still 0 from its declaration here, so a single location that is not
            ' LocationHome is inserted with IsDefault 0.
            If CInt(LocationList) = LocationHome Then
                intHome = 1
            End If
            strValues = "(" & _intStaffID & ", " & CInt(LocationList) & ", " & intHome & ")"
            strSQL = "Insert Into tbl_VERSLocationStaff " & strFields & " Values " & strValues
            intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
        End If
    End Function
    ''' <summary>
    ''' RowIndex is 1-based over all locations in ascending pkLocationID order, so 1 returns the
    ''' lowest ID and LocationCount returns the highest. An index outside 1 to the row count raises
    ''' on the Rows lookup, while an empty table returns 0.
    ''' </summary>
    Function GetLocationIDByRowIndex(ByVal RowIndex As Integer) As Integer
        Dim intID As Integer = 0
        strSQL = "Select pkLocationID From tbl_VERSLocation Order By pkLocationID"
        Dim DS As DataSet
        DS = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        If DS.Tables(0).Rows.Count > 0 Then
            intID = DS.Tables(0).Rows(RowIndex - 1)("pkLocationID")
        End If
        Return intID
    End Function
    ''' <summary>
    ''' Counts every row in tbl_VERSLocation, giving the upper bound of RowIndex for
    ''' GetLocationIDByRowIndex.
    ''' </summary>
    Function LocationCount() As Integer
        Dim intRecCount As Integer = 0
        strSQL = "Select Count(pkLocationID) As NumRec From tbl_VERSLocation "
        Dim DR As SqlDataReader
        DR = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If DR.Read Then
            intRecCount = DR("NumRec")
        End If
        DR.Close()
        DR = Nothing
        Return intRecCount
    End Function
    ''' <summary>
    ''' True when any row has the key, archived or not; Set_StaffDetails relies on this to choose
    ''' between update and insert.
    ''' </summary>
    Public Function StaffExists() As Boolean
        Dim blnReturn As Boolean = False
        strSQL = "Select pkStaffID From tbl_VERSStaffMember  Where pkStaffID = " & _intStaffID
        Dim DR As SqlDataReader
        DR = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If DR.Read Then
            blnReturn = True
        End If
        DR.Close()
        DR = Nothing
        Return blnReturn
    End Function

End Class
