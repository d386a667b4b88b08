Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' One row of tbl_VERSUsers, keyed by UserID. The string fields stay Nothing until a row is loaded
''' into them.
''' </summary>
Public Class UserDetails
    ''' <summary>
    ''' Key that SetUserDetails puts into its query. It starts at 0 and must be set through UserID
    ''' before loading, because loading never changes it.
    ''' </summary>
    Private _intUserID As Integer
    ''' <summary>
    ''' Filled straight from the UserType column with no null handling, unlike the string fields and
    ''' the three flags.
    ''' </summary>
    Private _intUserType As Integer
    ''' <summary>
    ''' Once a row loads, each string field below gets either the column text or an empty string.
    ''' Before that they are Nothing, so code that reads an unloaded object must allow for Nothing.
    ''' </summary>
    Private _strUserFirstName As String
    Private _strUserMiddleName As String
    Private _strUserLastName As String
    Private _strUsername As String
    Private _strPassword As String
    Private _strTitle As String
    Private _strJobTitle As String
    Private _strOrganization As String
    Private _strAddress As String
    Private _strCity As String
    Private _strState As String
    Private _strZip As String
    Private _strCountry As String
    Private _strHome As String
    Private _strWork As String
    Private _strMobile As String
    Private _strPage As String
    Private _strEmail As String
    Private _strSignature As String
    Private _strNotes As String
    ''' <summary>
    ''' The three flags start False, and every successful read in SetUserDetails rewrites all three.
    ''' </summary>
    Private _blnLogonStatus As Boolean
    Private _blnCanRunReports As Boolean
    Private _blnCanRunAdminReports As Boolean
    ''' <summary>
    ''' Changing UserID does not reload anything. The other fields keep the previous user's values
    ''' until SetUserDetails runs again and finds a row.
    ''' </summary>
    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property
    Public Property UserType() As Integer
        Get
            Return _intUserType
        End Get
        Set(ByVal Value As Integer)
            _intUserType = Value
        End Set
    End Property
    Public Property UserFirstName() As String
        Get
            Return _strUserFirstName
        End Get
        Set(ByVal Value As String)
            _strUserFirstName = Value
        End Set
    End Property
    Public Property UserMiddleName() As String
        Get
            Return _strUserMiddleName
        End Get
        Set(ByVal Value As String)
            _strUserMiddleName = Value
        End Set
    End Property
    Public Property UserLastName() As String
        Get
            Return _strUserLastName
        End Get
        Set(ByVal Value As String)
            _strUserLastName = Value
        End Set
    End Property
    Public Property Username() As String
        Get
            Return _strUsername
        End Get
        Set(ByVal Value As String)
            _strUsername = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds whatever the Password column stores, copied by SetUserDetails with no change made to
    ''' it in this class.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal Value As String)
            _strPassword = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(ByVal Value As String)
            _strTitle = Value
        End Set
    End Property
    Public Property JobTitle() As String
        Get
            Return _strJobTitle
        End Get
        Set(ByVal Value As String)
            _strJobTitle = Value
        End Set
    End Property
    Public Property Organization() As String
        Get
            Return _strOrganization
        End Get
        Set(ByVal Value As String)
            _strOrganization = Value
        End Set
    End Property
    Public Property Address() As String
        Get
            Return _strAddress
        End Get
        Set(ByVal Value As String)
            _strAddress = Value
        End Set
    End Property
    Public Property City() As String
        Get
            Return _strCity
        End Get
        Set(ByVal Value As String)
            _strCity = Value
        End Set
    End Property
    Public Property State() As String
        Get
            Return _strState
        End Get
        Set(ByVal Value As String)
            _strState = Value
        End Set
    End Property
    Public Property Zip() As String
        Get
            Return _strZip
        End Get
        Set(ByVal Value As String)
            _strZip = Value
        End Set
    End Property
    Public Property Country() As String
        Get
            Return _strCountry
        End Get
        Set(ByVal Value As String)
            _strCountry = Value
        End Set
    End Property
    Public Property Home() As String
        Get
            Return _strHome
        End Get
        Set(ByVal Value As String)
            _strHome = Value
        End Set
    End Property
    Public Property Work() As String
        Get
            Return _strWork
        End Get
        Set(ByVal Value As String)
            _strWork = Value
        End Set
    End Property
    Public Property Mobile() As String
        Get
            Return _strMobile
        End Get
        Set(ByVal Value As String)
            _strMobile = Value
        End Set
    End Property
    Public Property Page() As String
        Get
            Return _strPage
        End Get
        Set(ByVal Value As String)
            _strPage = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _strEmail
        End Get
        Set(ByVal Value As String)
            _strEmail = Value
        End Set
    End Property
    Public Property Signature() As String
        Get
            Return _strSignature
        End Get
        Set(ByVal Value As String)
            _strSignature = Value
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
    Public Property LogonStatus() As Boolean
        Get
            Return _blnLogonStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnLogonStatus = Value
        End Set
    End Property
    Public Property CanRunReports() As Boolean
        Get
            Return _blnCanRunReports
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRunReports = Value
        End Set
    End Property
    Public Property CanRunAdminReports() As Boolean
        Get
            Return _blnCanRunAdminReports
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRunAdminReports = Value
        End Set
    End Property


    ''' <summary>
    ''' Loads the row for _intUserID into this object. Returns False and changes no field when no
    ''' row matches.
    ''' </summary>
    Public Function SetUserDetails() As Boolean
        ' Reads the connection string from the ERSDSN application setting on every call, so
        ' nothing is cached between calls.
        Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
        ' Stays False unless a row is read, and it is the only value returned.
        Dim blnExists As Boolean = False
        ' The integer key is turned into text and appended. For example, UserID 42 gives "SELECT *
        ' From tbl_VERSUsers Where UserID = 42", and -7 gives "... Where UserID = -7". Because the
        ' query selects every column, the fields below look columns up by name, so column order in
        ' the table does not matter.
        Dim strSQL As String = "SELECT * From tbl_VERSUsers Where UserID = " & _intUserID.ToString

        ' The reader is declared and obtained before the Try, so the Finally block can close it
        ' once reading starts.
        Dim DR As SqlDataReader
        ' Runs outside the Try, so if opening the connection or running the query throws, the
        ' exception leaves the method before there is a reader to close.
        DR = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        Try
            ' Only the first matching row is read.
            If DR.Read Then
                ' Set before any field is read. If a later conversion throws, the exception
                ' escapes and the return is skipped, and any fields assigned before the failure
                ' already hold the new row's values.
                blnExists = True
                ' UserType has no null check, so a DBNull here throws a cast error before the
                ' remaining fields are loaded.
                _intUserType = DR("UserType")
                ' Joining with "" turns a null column into an empty string instead of throwing.
                ' UserMiddleName is never set here, so it keeps whatever value it had.
                _strUsername = "" & DR("Username")
                _strPassword = "" & DR("Password")
                _strTitle = "" & DR("Title")
                ' Column names and field names don't always match. FirstName feeds UserFirstName,
                ' LastName feeds UserLastName, the HomePhone, WorkPhone and MobilePhone columns
                ' feed Home, Work and Mobile, and EmailAddress feeds Email.
                _strUserFirstName = "" & DR("FirstName")
                _strUserLastName = "" & DR("LastName")
                _strJobTitle = "" & DR("JobTitle")
                _strOrganization = "" & DR("Organization")
                _strAddress = "" & DR("Address")
                _strCity = "" & DR("City")
                _strState = "" & DR("State")
                _strZip = "" & DR("Zip")
                _strCountry = "" & DR("Country")
                _strHome = "" & DR("HomePhone")
                _strWork = "" & DR("WorkPhone")
                _strMobile = "" & DR("MobilePhone")
                _strPage = "" & DR("Page")
                _strEmail = "" & DR("EmailAddress")
                _strSignature = "" & DR("Signature")
                _strNotes = "" & DR("Notes")
                ' Each flag is assigned on both paths, so a null reads as False and a reused object
                ' never keeps an earlier True.
                If Not IsDBNull(DR("LogonStatus")) Then
                    ' DR("LogonStatus") returns an Object, which this assignment converts to
                    ' Boolean implicitly, so the line depends on the project allowing implicit
                    ' conversion.
                    _blnLogonStatus = DR("LogonStatus")
                Else
                    _blnLogonStatus = False
                End If
                ' CanRunReports and CanRunAdminReports are loaded independently, so nothing here
                ' makes one imply the other. A row can grant admin reports while CanRunReports
                ' reads False.
                If Not IsDBNull(DR("CanRunReports")) Then
                    _blnCanRunReports = DR("CanRunReports")
                Else
                    _blnCanRunReports = False
                End If
                If Not IsDBNull(DR("CanRunAdminReports")) Then
                    _blnCanRunAdminReports = DR("CanRunAdminReports")
                Else
                    _blnCanRunAdminReports = False
                End If
            End If
        Finally
            'Close data reader, also when reading the row throws
            DR.Close()
        End Try
        ' Closing the reader also releases the connection SqlHelper opened for it.
        DR = Nothing
        ' Callers should check this result. False means no row had this UserID, and every field
        ' still holds what it had before the call, including values left from an earlier load of a
        ' different user.
        Return blnExists
    End Function
End Class
