' Holds one row of tbl_VERSLocation in private fields behind read-write properties, and moves it
' to and from SQL Server through SqlHelper using the connection string from the ERSDSN app
' setting. Get_LocationDetails fills the fields for the current LocationID. Set_LocationDetails
' saves them, choosing update or insert with LocationExists, and then copies the location's name
' into tbl_PublishingList through SetPublishingLocations, which chooses the same way with
' PublishingLocationExists. Each method builds its statement in the shared strSQL field, so calls
' on one instance must not overlap. LocationID must be set before loading or saving, because every
' query filters on it.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class LocationDetails

    ''' <summary>
    ''' Key used by every query; it stays 0 until it is set, or until an insert writes back the new
    ''' identity.
    ''' </summary>
    Private _intLocationID As Integer
    ''' <summary>
    ''' String fields start as "" so that a property read before loading returns empty text, not
    ''' Nothing.
    ''' </summary>
    Private _strLocationName As String = ""
    Private _strDisplayName As String = ""
    Private _strAddress1 As String = ""
    Private _strAddress2 As String = ""
    Private _strCity As String = ""
    Private _strPhone1 As String = ""
    Private _strPhone2 As String = ""
    Private _strFax1 As String = ""
    Private _strFax2 As String = ""
    Private _strNotes As String = ""
    Private _intMaxLeaveAllow As Integer

    Property MaxLeaveAllow() As Integer
        Get
            Return _intMaxLeaveAllow
        End Get
        Set(ByVal Value As Integer)
            _intMaxLeaveAllow = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this chooses the row that Get_LocationDetails and Set_LocationDetails act on; an id
    ''' with no matching row makes Set_LocationDetails insert.
    ''' </summary>
    Property LocationID() As Integer
        Get
            Return _intLocationID
        End Get
        Set(ByVal Value As Integer)
            _intLocationID = Value
        End Set
    End Property

    Property LocationName() As String
        Get
            Return _strLocationName
        End Get
        Set(ByVal Value As String)
            _strLocationName = Value
        End Set
    End Property

    Property DisplayName() As String
        Get
            Return _strDisplayName
        End Get
        Set(ByVal Value As String)
            _strDisplayName = Value
        End Set
    End Property

    Property Address1() As String
        Get
            Return _strAddress1
        End Get
        Set(ByVal Value As String)
            _strAddress1 = Value
        End Set
    End Property

    Property Address2() As String
        Get
            Return _strAddress2
        End Get
        Set(ByVal Value As String)
            _strAddress2 = Value
        End Set
    End Property

    Property City() As String
        Get
            Return _strCity
        End Get
        Set(ByVal Value As String)
            _strCity = Value
        End Set
    End Property

    Property Telephone1() As String
        Get
            Return _strPhone1
        End Get
        Set(ByVal Value As String)
            _strPhone1 = Value
        End Set
    End Property

    Property Telephone2() As String
        Get
            Return _strPhone2
        End Get
        Set(ByVal Value As String)
            _strPhone2 = Value
        End Set
    End Property

    Property Fax1() As String
        Get
            Return _strFax1
        End Get
        Set(ByVal Value As String)
            _strFax1 = Value
        End Set
    End Property

    Property Fax2() As String
        Get
            Return _strFax2
        End Get
        Set(ByVal Value As String)
            _strFax2 = Value
        End Set
    End Property

    Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(ByVal Value As String)
            _strNotes = Value
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run when the object is constructed, so a non-numeric Region setting
    ''' throws at construction; a missing setting converts to 0.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' Passed to every SqlHelper call, so each query opens its own connection from this string.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Shared scratch buffer for the statement text; each method overwrites it before running a
    ''' query.
    ''' </summary>
    Dim strSQL As String

    ''' <summary>
    ''' Loads the row whose pkLocationID equals LocationID into the fields. If no row matches, every
    ''' field keeps its current value. It is declared without a return type and returns nothing.
    ''' </summary>
    Function Get_LocationDetails()

        strSQL = "Select * From tbl_VERSLocation " & _
         " Where pkLocationID = " & _intLocationID
        Dim dtrLocDetails As SqlDataReader
        ' The reader holds its connection open until it is closed, which is why Close is called at
        ' the end of this method.
        dtrLocDetails = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        ' The key is unique, so at most one row is read; an empty result skips all the
        ' assignments.
        If dtrLocDetails.Read() Then
            _intLocationID = dtrLocDetails("pkLocationID")
            ' NULL columns are skipped because assigning DBNull to a String field would throw;
            ' such a field keeps its earlier value, which is "" on a fresh instance.
            If Not IsDBNull(dtrLocDetails("DisplayName")) Then
                _strDisplayName = dtrLocDetails("DisplayName")
            End If
            If Not IsDBNull(dtrLocDetails("LocationName")) Then
                _strLocationName = dtrLocDetails("LocationName")
            End If
            If Not IsDBNull(dtrLocDetails("Address1")) Then
                _strAddress1 = dtrLocDetails("Address1")
            End If
            If Not IsDBNull(dtrLocDetails("Address2")) Then
                _strAddress2 = dtrLocDetails("Address2")
            End If
            If Not IsDBNull(dtrLocDetails("City")) Then
                _strCity = dtrLocDetails("City")
            End If
            If Not IsDBNull(dtrLocDetails("Phone1")) Then
                _strPhone1 = dtrLocDetails("Phone1")
            End If
            If Not IsDBNull(dtrLocDetails("Phone2")) Then
                _strPhone2 = dtrLocDetails("Phone2")
            End If
            If Not IsDBNull(dtrLocDetails("Fax1")) Then
                _strFax1 = dtrLocDetails("Fax1")
            End If
            If Not IsDBNull(dtrLocDetails("Fax2")) Then
                _strFax2 = dtrLocDetails("Fax2")
            End If
            If Not IsDBNull(dtrLocDetails("Notes")) Then
                _strNotes = dtrLocDetails("Notes")
            End If
            ' The column value is converted implicitly to Integer, so a non-NULL column must hold
            ' a whole number.
            If Not IsDBNull(dtrLocDetails("MaxLeaveAllow")) Then
                _intMaxLeaveAllow = dtrLocDetails("MaxLeaveAllow")
            End If
        End If
        dtrLocDetails.Close()
        dtrLocDetails = Nothing

    End Function


    ''' <summary>
    ''' Saves the fields as an update when the row exists and as an insert otherwise. Either way it
    ''' then refreshes the publishing list entry for the same id.
    ''' </summary>
    Function Set_LocationDetails()

        If LocationExists() Then        'Record already in db, update
            ' In VB the array bound is the upper index, so (11) gives twelve slots, numbered 0 to
            ' 11.
            Dim prmParams(11) As SqlParameter

            prmParams(0) = New SqlParameter("@LocationName", SqlDbType.NVarChar, 255, "LocationName")
            prmParams(0).Value = _strLocationName
            prmParams(1) = New SqlParameter("@DisplayName", SqlDbType.NVarChar, 255, "DisplayName")
            prmParams(1).Value = _strDisplayName
            prmParams(2) = New SqlParameter("@Address1", SqlDbType.NVarChar, 255, "Address1")
            prmParams(2).Value = _strAddress1
            prmParams(3) = New SqlParameter("@Address2", SqlDbType.NVarChar, 255, "Address2")
            prmParams(3).Value = _strAddress2
            prmParams(4) = New SqlParameter("@City", SqlDbType.NVarChar, 255, "City")
            prmParams(4).Value = _strCity
            prmParams(5) = New SqlParameter("@Phone1", SqlDbType.NVarChar, 50, "Phone1")
            prmParams(5).Value = _strPhone1
            prmParams(6) = New SqlParameter("@Phone2", SqlDbType.NVarChar, 50, "Phone2")
            prmParams(6).Value = _strPhone2
            prmParams(7) = New SqlParameter("@Fax1", SqlDbType.NVarChar, 50, "Fax1")
            prmParams(7).Value = _strFax1
            prmParams(8) = New SqlParameter("@Fax2", SqlDbType.NVarChar, 50, "Fax2")
            prmParams(8).Value = _strFax2
            ' 1073741823 is the largest size ntext allows, so Notes is not cut short by the
            ' parameter.
            prmParams(9) = New SqlParameter("@Notes", SqlDbType.NText, 1073741823, "Notes")
            prmParams(9).Value = _strNotes
            prmParams(10) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            ' LastUpdated is stamped from the clock of the machine running this code, not the
            ' database server.
            prmParams(10).Value = Now()
            prmParams(11) = New SqlParameter("@MaxLeaveAllow", SqlDbType.Int, 4, "MaxLeaveAllow")
            prmParams(11).Value = _intMaxLeaveAllow
            ' The column values travel as parameters, while the key is placed directly into the
            ' WHERE text.
            strSQL = "Update tbl_VERSLocation" & _
            " Set LocationName = @LocationName, DisplayName = @DisplayName, Address1 = @Address1, Address2 = @Address2, City = @City, Phone1 = @Phone1, Phone2 = @Phone2, Fax1 = @Fax1, Fax2 = @Fax2, Notes = @Notes, LastUpdated = @LastUpdated, MaxLeaveAllow = @MaxLeaveAllow " & _
            " Where pkLocationID = " & _intLocationID

            Dim intRowsAffected As Integer
            intRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, prmParams)
        Else
            ' The insert needs fourteen parameters (0 to 13): the update's twelve plus DateEntered
            ' and Archive.
            Dim prmParams(13) As SqlParameter

            prmParams(0) = New SqlParameter("@LocationName", SqlDbType.NVarChar, 255, "LocationName")
            prmParams(0).Value = _strLocationName
            prmParams(1) = New SqlParameter("@DisplayName", SqlDbType.NVarChar, 255, "DisplayName")
            prmParams(1).Value = _strDisplayName
            prmParams(2) = New SqlParameter("@Address1", SqlDbType.NVarChar, 255, "Address1")
            prmParams(2).Value = _strAddress1
            prmParams(3) = New SqlParameter("@Address2", SqlDbType.NVarChar, 255, "Address2")
            prmParams(3).Value = _strAddress2
            prmParams(4) = New SqlParameter("@City", SqlDbType.NVarChar, 255, "City")
            prmParams(4).Value = _strCity
            prmParams(5) = New SqlParameter("@Phone1", SqlDbType.NVarChar, 50, "Phone1")
            prmParams(5).Value = _strPhone1
            prmParams(6) = New SqlParameter("@Phone2", SqlDbType.NVarChar, 50, "Phone2")
            prmParams(6).Value = _strPhone2
            prmParams(7) = New SqlParameter("@Fax1", SqlDbType.NVarChar, 50, "Fax1")
            prmParams(7).Value = _strFax1
            prmParams(8) = New SqlParameter("@Fax2", SqlDbType.NVarChar, 50, "Fax2")
            prmParams(8).Value = _strFax2
            prmParams(9) = New SqlParameter("@Notes", SqlDbType.NText, 1073741823, "Notes")
            prmParams(9).Value = _strNotes
            prmParams(10) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            ' DateEntered and LastUpdated come from separate calls to Now(), so they can differ
            ' slightly.
            prmParams(10).Value = Now()
            prmParams(11) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            prmParams(11).Value = Now()
            prmParams(12) = New SqlParameter("@MaxLeaveAllow", SqlDbType.Int, 4, "MaxLeaveAllow")
            prmParams(12).Value = _intMaxLeaveAllow
            prmParams(13) = New SqlParameter("@Archive", SqlDbType.Bit, 1, "Archive")
            ' Every new location starts with Archive set to False.
            prmParams(13).Value = False

            Dim strFields As String = "(LocationName, DisplayName, Address1, Address2, City, Phone1, Phone2, Fax1, Fax2, Notes, DateEntered, LastUpdated, MaxLeaveAllow, Archive)"
            Dim strValues As String = "(@LocationName, @DisplayName, @Address1, @Address2, @City, @Phone1, @Phone2, @Fax1, @Fax2, @Notes, @DateEntered, @LastUpdated, @MaxLeaveAllow, @Archive)"

            ' The batch inserts the row and then selects it back by @@IDENTITY, so the reader's
            ' single row carries the new key.
            strSQL = "Insert Into tbl_VERSLocation " & strFields & " Values " & strValues & ";Select pkLocationID From tbl_VERSLocation Where pkLocationID = @@IDENTITY"

            Dim dtrLoc As SqlDataReader
            dtrLoc = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, prmParams)
            If dtrLoc.Read() Then
                ' The new key is written back here, and SetPublishingLocations below then uses it
                ' as ItemID; if nothing is read, the old id stays.
                _intLocationID = dtrLoc("pkLocationID")
            End If
            dtrLoc.Close()
            dtrLoc = Nothing
        End If
        ' This runs after both branches, so after an insert the publishing entry uses the id just
        ' assigned.
        SetPublishingLocations()
    End Function

    ''' <summary>
    ''' Keeps the tbl_PublishingList row whose ItemID equals LocationID matched to the location's
    ''' name. Both branches write ItemCode as NULL and stamp LastUpdated. An insert also sets
    ''' DateEntered and marks PublishStatus True; an update leaves those columns as they are.
    ''' </summary>
    Function SetPublishingLocations()

        Dim prmParams() As SqlParameter
        Dim intRowsAffected As Integer

        If PublishingLocationExists() Then        'Record already in db, update

            ' ReDim sizes the shared array for this branch: three parameters, indexes 0 to 2.
            ReDim prmParams(2)

            prmParams(0) = New SqlParameter("@ItemName", SqlDbType.NVarChar, 255, "ItemName")
            prmParams(0).Value = _strLocationName
            prmParams(1) = New SqlParameter("@ItemCode", SqlDbType.NVarChar, 3, "ItemCode")
            ' DBNull.Value sends SQL NULL, so an update clears any ItemCode already stored.
            prmParams(1).Value = System.DBNull.Value
            prmParams(2) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            prmParams(2).Value = Now()

            strSQL = "Update tbl_PublishingList Set ItemName = @ItemName, ItemCode = @ItemCode, LastUpdated = @LastUpdated " & _
            "Where ItemID = " & _intLocationID

        Else        'New record, insert

            ' The insert branch needs six parameters, indexes 0 to 5. ItemID is supplied from the
            ' location id rather than generated by the table.
            ReDim prmParams(5)

            prmParams(0) = New SqlParameter("@ItemID", SqlDbType.Int, 5, "ItemID")
            prmParams(0).Value = _intLocationID
            prmParams(1) = New SqlParameter("@ItemName", SqlDbType.NVarChar, 255, "ItemName")
            prmParams(1).Value = _strLocationName
            prmParams(2) = New SqlParameter("@ItemCode", SqlDbType.NVarChar, 3, "ItemCode")
            prmParams(2).Value = System.DBNull.Value
            prmParams(3) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            prmParams(3).Value = Now()
            prmParams(4) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            prmParams(4).Value = Now()
            prmParams(5) = New SqlParameter("@PublishStatus", SqlDbType.Bit, 1, "PublishStatus")
            ' New entries start as published.
            prmParams(5).Value = True

            Dim strPubFields As String = "(ItemID, ItemName, ItemCode, DateEntered, LastUpdated, PublishStatus)"
            Dim strPubValues As String = "(@ItemID, @ItemName, @ItemCode, @DateEntered, @LastUpdated, @PublishStatus)"

            strSQL = "Insert Into tbl_PublishingList " & strPubFields & " Values " & strPubValues

        End If

        ' A single call runs whichever statement the branch above built, with the matching
        ' parameter array.
        intRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, prmParams)

    End Function

    ''' <summary>
    ''' Returns True when at least one publishing row has ItemID equal to LocationID, and False
    ''' otherwise, including when no id has been set.
    ''' </summary>
    Function PublishingLocationExists() As Boolean

        Dim blnLocExists As Boolean = False

        strSQL = "Select ItemID From tbl_PublishingList " & _
         " Where ItemID = " & _intLocationID
        Dim dtrPubLocDetails As SqlDataReader
        dtrPubLocDetails = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If dtrPubLocDetails.Read() Then      'location exists in publishing list
            blnLocExists = True
        End If
        dtrPubLocDetails.Close()
        dtrPubLocDetails = Nothing

        ' Assigning to the function name sets the value returned when the function ends.
        PublishingLocationExists = blnLocExists

    End Function


    ''' <summary>
    ''' Returns True when tbl_VERSLocation has a row for LocationID. Set_LocationDetails uses it to
    ''' choose between update and insert, so with an unset id of 0 the choice depends on whether a
    ''' row with key 0 exists.
    ''' </summary>
    Function LocationExists() As Boolean
        Dim blnLocExists As Boolean = False
        strSQL = "Select pkLocationID From tbl_VERSLocation " & _
         " Where pkLocationID = " & _intLocationID
        Dim dtrLocDetails As SqlDataReader
        dtrLocDetails = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If dtrLocDetails.Read() Then      'location exists in location table
            blnLocExists = True
        End If
        ' The reader is closed before the result is returned, so no connection stays open between
        ' this check and the save that follows it.
        dtrLocDetails.Close()
        dtrLocDetails = Nothing
        LocationExists = blnLocExists
    End Function


End Class
