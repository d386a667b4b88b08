Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Security
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks

Public Class SecurityCheck
    Inherits Page

    Private _intUserID As Integer
    Private _intUserType As Integer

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

    Public Function RunCheck() As Boolean
        Dim bSecure As Boolean = False
        'Check if session ERS_User object exists
        'Also check if User ID exists in Session Variable
        If Not IsNothing(Session("ERS_USER")) Then
            If IsNumeric(Session("ERS_USER").UserID) Then
                _intUserID = Session("ERS_USER").UserID
                'User may login
                bSecure = True
            End If
        End If

        Return bSecure

    End Function

    Public Function GetScriptName(ByVal strScriptName As String) As String
        'Find in the web.config the users Home Directory, if any...
        Dim strHomeDir As String = ConfigurationSettings.AppSettings("APPHOST")
        If Not strHomeDir = "" Then
            Dim strPath As String
            strPath = "/" & strHomeDir
            'Name of WebApp home dir has been found, now strip it out of script name
            'so that navigator panels are happy!!!
            strScriptName = Replace(strScriptName, strPath, "", , , CompareMethod.Text) 'careful of case
        Else
            'no dir found in web.config, but may still be set in IIS and appear in script name
            If Mid(strScriptName, 1, 1) = ("/") Then
                'Path has been found in Script Name, but not listed in web.config, so assumes in IIS
                strScriptName = Mid(strScriptName, 2, Len(strScriptName) - 1)
            End If
        End If

        Return strScriptName 'Makes users Home Dir Transparent to Control creator
        'Useful for cases in WebPathways, etc, where scriptname picks up users home dir
        'and needs to be removed before control will work properly...
    End Function

    Public Function IsAdministrator() As Boolean
        Dim blnFound As Boolean = False

        Dim strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")
        Dim strQuery As String = "SELECT UserType FROM tbl_VERSUsers WHERE UserID = " & _intUserID.ToString
        'Get a datareader
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strQuery)

        'Read the record
        If dr.Read Then
            If IsNumeric(dr.Item("UserType")) Then
                'Pass out user type
                _intUserType = CInt(dr.Item("UserType"))
            Else
                _intUserType = 0
            End If

            'cycle through the user types and return true if admin
            Select Case _intUserType
                Case SyraBex.UserType.Admin
                    blnFound = True
                Case SyraBex.UserType.SuperUser
                    blnFound = True
                Case Else 'Not an administrator
            End Select
        End If

        'Close the connection
        dr.Close()
        dr = Nothing

        Return blnFound
    End Function

    Public Function IsDemoAdmin() As Boolean
        'Used to check if a given user is part of the demo admin group
        'Returns False if the user is NOT a member
        Dim blnFound As Boolean = False

        Dim strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")
        Dim strQuery As String = "SELECT UserType FROM tbl_VERSUsers WHERE UserID = " & _intUserID.ToString
        'Get a datareader
        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strQuery)

        'Read the record
        If dr.Read Then
            If IsNumeric(dr.Item("UserType")) Then
                'Pass out user type
                _intUserType = CInt(dr.Item("UserType"))
            Else
                _intUserType = 0
            End If

            'cycle through the user types and return true if admin
            Select Case _intUserType
                Case SyraBex.UserType.SuperUser
                    blnFound = True
                Case Else 'Not an administrator
            End Select
        End If

        'Close the connection
        dr.Close()
        dr = Nothing

        Return blnFound
    End Function

End Class
