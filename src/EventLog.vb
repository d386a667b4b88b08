Imports SyraBex.ErrService
Imports System
Imports System.Web
Imports System.Configuration
Imports System.Security.Principal
Imports System.Diagnostics
Imports System.Security.Permissions
Imports System.Net
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.IO

''' <summary>
''' Holds error details and sends a report string to the remote error-log web service. The URL,
''' credentials, proxy settings and timeout come from WebServiceSettings.
''' </summary>
Public Class EventLog
	Inherits WebServiceSettings
	Private _strApplicationName As String = ""
	Private _strApplicationVersion As String = ""
	Private _strProductName As String = ""
	Private _strCompanyName As String = ""
	Private _strCopyRight As String = ""
	Private _strErrorPage As String = ""
	Private _strMessage As String = ""
	Private _strSource As String = ""
	Private _strStackTrace As String = ""
	Private _strException As String = ""
	Private _strInnerTrace As String = ""
	Private _strIPAddress As String = ""
	Private _strServer As String = ""
	Private _strBrowser As String = ""
	Private _strOS As String = ""
	Private _strDateRecorded As String = ""

	Private strAppPath As String = ConfigurationSettings.AppSettings("ApplicationPath")
	''' <summary>
	''' Region must be numeric in the app settings, or creating this object throws.
	''' </summary>
	Private intRegion As Integer = ConfigurationSettings.AppSettings("Region")

#Region " Properties "

	Public Property CompanyName() As String
		Get
			Return _strCompanyName
		End Get
		Set(ByVal Value As String)
			_strCompanyName = Value
		End Set
	End Property

	Public Property CopyRight() As String
		Get
			Return _strCopyRight
		End Get
		Set(ByVal Value As String)
			_strCopyRight = Value
		End Set
	End Property

	Public Property ApplicationName() As String
		Get
			Return _strApplicationName
		End Get
		Set(ByVal Value As String)
			_strApplicationName = Value
		End Set
	End Property

	Public Property ApplicationVersion() As String
		Get
			Return _strApplicationVersion
		End Get
		Set(ByVal Value As String)
			_strApplicationVersion = Value
		End Set
	End Property

	Public Property ProductName() As String
		Get
			Return _strProductName
		End Get
		Set(ByVal Value As String)
			_strProductName = Value
		End Set
	End Property

	Public Property ErrorPage() As String
		Get
			Return _strErrorPage
		End Get
		Set(ByVal Value As String)
			_strErrorPage = Value
		End Set
	End Property

	Public Property ServerURL() As String
		Get
			Return _strServer
		End Get
		Set(ByVal Value As String)
			_strServer = Value
		End Set
	End Property

	Public Property BroswerInfo() As String
		Get
			Return _strBrowser
		End Get
		Set(ByVal Value As String)
			_strBrowser = Value
		End Set
	End Property

	Public Property OperatingSystem() As String
		Get
			Return _strOS
		End Get
		Set(ByVal Value As String)
			_strOS = Value
		End Set
	End Property

	Public Property Message() As String
		Get
			Return _strMessage
		End Get
		Set(ByVal Value As String)
			_strMessage = Value
		End Set
	End Property

	Public Property Source() As String
		Get
			Return _strSource
		End Get
		Set(ByVal Value As String)
			_strSource = Value
		End Set
	End Property

	Public Property StackTrace() As String
		Get
			Return _strStackTrace
		End Get
		Set(ByVal Value As String)
			_strStackTrace = Value
		End Set
	End Property

	Public Property ExceptionTitle() As String
		Get
			Return _strException
		End Get
		Set(ByVal Value As String)
			_strException = Value
		End Set
	End Property

	Public Property InnerTrace() As String
		Get
			Return _strInnerTrace
		End Get
		Set(ByVal Value As String)
			_strInnerTrace = Value
		End Set
	End Property

	Public Property IPAddress() As String
		Get
			Return _strIPAddress
		End Get
		Set(ByVal Value As String)
			_strIPAddress = Value
		End Set
	End Property

	Public Property DateRecorded() As String
		Get
			Return _strDateRecorded
		End Get
		Set(ByVal Value As String)
			_strDateRecorded = Value
		End Set
	End Property

#End Region

#Region " Methods "

	''' <summary>
	''' Sends ReportDetails in a single ComposeErrorReport call. Nothing here catches errors, so a
	''' bad proxy Uri, an authentication failure or a timeout reaches the caller.
	''' </summary>
	Public Function SendErrorReport(ByVal ReportDetails As String)

		Dim boolProxy As Boolean = False

		' ** Send Info to Version 2 Error Log Reporting Web Service
		Dim wsErrorLog As ErrService.wsErrorLog  = New ErrService.wsErrorLog

		' ** Set URL for the new Web Service needed for Na/Yr/Day support.  The path saved in the web.config was
		' ** referencing an incorrect path on the server
		wsErrorLog.Url = _strURL

		' ** If Proxy info is supplied then set the proxy for the web service call
		If _strProxyURL <> "" Then boolProxy = True
		' ** Assign proxy username/password with domain as part of the username
		' ** All information, if supplied, is required
		Dim wpCredential As New NetworkCredential  'Proxy NetworkCredential
		' The proxy credential is always built. It only takes effect through wpProxy, which is
		' attached only when a proxy URL is set.
		wpCredential.UserName = _strProxyUsername  'Lookup the Proxy Username 
		wpCredential.Password = _strProxyPassword  'Lookup Proxy Password from above UserName
		wpCredential.Domain = _strProxyDomain      'Prior to calling, add proxy optional struct with elements

		Dim wpProxy As New WebProxy
		If _strProxyURL <> "" Then
			If _strProxyPort = "" Then
				wpProxy.Address = New Uri(_strProxyURL)
			Else
				wpProxy.Address = New Uri(_strProxyURL & ":" & _strProxyPort)
			End If
		End If
		' Local addresses skip the proxy even when one is attached.
		wpProxy.BypassProxyOnLocal = True
		wpProxy.Credentials = wpCredential

		If boolProxy Then
			wsErrorLog.Proxy = wpProxy
		End If
		' ** Assign NT domain username/password for Web Service Method call
		' ** All information is required
		Dim ntNetCred As New NetworkCredential     'Web Service NetworkCredential
		ntNetCred.UserName = _strUsername      'Web Service Call Username
		ntNetCred.Password = _strPassword       'Password for above Username
		ntNetCred.Domain = _strDomain

		' These credentials authenticate the service call itself, separately from the proxy
		' credentials.
		wsErrorLog.Credentials = ntNetCred

		' ** Had some timeout issues during heavy load
		wsErrorLog.Timeout = _intTimeout

		' The call is synchronous and blocks the current request until it replies or the timeout
		' set above runs out. That timeout is in milliseconds.
		wsErrorLog.ComposeErrorReport(ReportDetails)

		wsErrorLog = Nothing
		wpProxy = Nothing
		wpCredential = Nothing
		ntNetCred = Nothing

	End Function

	''' <summary>
	''' "&amp;" must be replaced first, or the "&amp;" in "&amp;lt;" and "&amp;gt;" would become
	''' "&amp;amp;lt;". For example, "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". Quotes are left
	''' alone, so the result is meant for element text.
	''' </summary>
	Public Function ReplaceChars(ByVal strReplace As String) As String

		strReplace = Replace(strReplace, "&", "&amp;")
		strReplace = Replace(strReplace, "<", "&lt;")
		strReplace = Replace(strReplace, ">", "&gt;")

		Return strReplace
	End Function

#End Region

End Class
