Imports Microsoft.VisualBasic

''' <summary>
''' Holds the settings for reaching a web service: endpoint, its credentials, an optional proxy with
''' separate credentials, and a timeout. Nothing is validated or defaulted here, so the strings
''' start as Nothing and Timeout starts as 0 until set.
''' </summary>
Public Class WebServiceSettings
    ''' <summary>
    ''' These backing fields are public and also wrapped by the properties below, so callers can use
    ''' either and both reach the same storage.
    ''' </summary>
    public _strUsername As String    ' configuration of web Service
    public _strPassword As String    ' configuration of web Service
    public _strDomain As String      ' configuration of web Service
    public _strURL As String         ' configuration of web Service
    public _strProxyURL As String   ' configuration of web Service
    Public _strProxyPort As String   ' configuration of web Service 
    Public _strProxyUsername As String ' configuration of web Service
    Public _strProxyPassword As String ' configuration of web Service
    Public _strProxyDomain As String  ' configuration of web Service
    Public _intTimeout As Integer    ' configuration of web Service

    ''' <summary>
    ''' Each getter returns its value by assigning to the property name, which VB treats as the
    ''' return value. Each setter stores the value unchanged.
    ''' </summary>
    Public Property Username() As String
        Get
            Username = _strUsername
        End Get
        Set(ByVal value As String)
            _strUsername = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Password = _strPassword
        End Get
        Set(ByVal value As String)
            _strPassword = value
        End Set
    End Property
    Public Property Domain() As String
        Get
            Domain = _strDomain
        End Get
        Set(ByVal value As String)
            _strDomain = value
        End Set
    End Property
    Public Property URL() As String
        Get
            URL = _strURL
        End Get
        Set(ByVal value As String)
            _strURL = value
        End Set
    End Property
    Public Property ProxyURL() As String
        Get
            ProxyURL = _strProxyURL
        End Get
        Set(ByVal value As String)
            _strProxyURL = value
        End Set
    End Property
    ''' <summary>
    ''' The port is kept as text and is not checked to be numeric.
    ''' </summary>
    Public Property ProxyPort() As String
        Get
            ProxyPort = _strProxyPort
        End Get
        Set(ByVal value As String)
            _strProxyPort = value
        End Set
    End Property
    Public Property ProxyUsername() As String
        Get
            ProxyUsername = _strProxyUsername
        End Get
        Set(ByVal value As String)
            _strProxyUsername = value
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            ProxyPassword = _strProxyPassword
        End Get
        Set(ByVal value As String)
            _strProxyPassword = value
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            ProxyDomain = _strProxyDomain
        End Get
        Set(ByVal value As String)
            _strProxyDomain = value
        End Set
    End Property
    ''' <summary>
    ''' Timeout is the only non-string setting. Its unit is not defined in this class.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Timeout = _intTimeout
        End Get
        Set(ByVal value As Integer)
            _intTimeout = value
        End Set
    End Property

End Class
