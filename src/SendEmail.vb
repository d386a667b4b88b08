Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Quiksoft.EasyMail.SMTP

Public Class SendEmail


    Private strMailServer As String = System.Configuration.ConfigurationSettings.AppSettings("MailExchange")
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Private strSQL As String

    Private _strRecipientName As String
    Private _strRecipientEmail As String
    Private _strFromName As String
    Private _strFromEmail As String
    Private _strMessage As String
    Private _strEmailFormat As String
    Private _strRecipientType As String
    Private _strSubject As String

    Public Property RecipientName() As String
        Get
            Return _strRecipientName
        End Get
        Set(ByVal Value As String)
            _strRecipientName = Value
        End Set
    End Property

    Public Property RecipientEmail() As String
        Get
            Return _strRecipientEmail
        End Get
        Set(ByVal Value As String)
            _strRecipientEmail = Value
        End Set
    End Property

    Public Property FromName() As String
        Get
            Return _strFromName
        End Get
        Set(ByVal Value As String)
            _strFromName = Value
        End Set
    End Property

    Public Property FromEmail() As String
        Get
            Return _strFromEmail
        End Get
        Set(ByVal Value As String)
            _strFromEmail = Value
        End Set
    End Property

    Public Property EmailMessage() As String
        Get
            Return _strMessage
        End Get
        Set(ByVal Value As String)
            _strMessage = Value
        End Set
    End Property

    Public Property EmailRecipientType() As String
        Get
            Return _strRecipientType
        End Get
        Set(ByVal Value As String)
            _strRecipientType = Value 'TO or CC
        End Set
    End Property

    Public Property EmailFormat() As String 'This property expects either the value 'Text' or 'Html
        Get
            Return _strEmailFormat
        End Get
        Set(ByVal Value As String)
            _strEmailFormat = Value
        End Set
    End Property

    Public Property EmailSubject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal Value As String)
            _strSubject = Value
        End Set
    End Property

    Public Function Get_EmailTemplate(ByVal EmailID As Integer) As String
        Dim strBody As String
        strSQL = "Select TemplateText From tbl_EmailTemplates Where EmailID = " & EmailID.ToString

        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        If ds.Tables(0).Rows.Count > 0 Then
            If Not IsDBNull(ds.Tables(0).Rows(0).Item("TemplateText")) Then
                strBody = ds.Tables(0).Rows(0).Item("TemplateText")
            End If
        End If

        Return strBody
    End Function

    Public Function Get_ThisEmailSubject(ByVal EmailID As Integer) As String
        'Retrieves the subject paired to the EmailID of the template
        Dim strSubject As String
        strSQL = "Select EmailTitle From tbl_EmailTemplates Where EmailID = " & EmailID.ToString

        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        If ds.Tables(0).Rows.Count > 0 Then
            If Not IsDBNull(ds.Tables(0).Rows(0).Item("EmailTitle")) Then
                strSubject = ds.Tables(0).Rows(0).Item("EmailTitle")
            End If
        End If

        Return strSubject

    End Function

    Public Function ReplaceTags(ByVal strBodyMessage As String, ByVal RecieverEmail As String) As String
        'Replaces common tags associated with this system
        'function currently only works with email templates
        'strBodyMessage is the template
        'RecieverEmail is the email of the site member that will be replaced into the template
        Dim k As Integer
        Dim dr As SqlDataReader
        Dim Home As String = System.Configuration.ConfigurationSettings.AppSettings("HomePage")
        Dim strCompany, strAdmin, strSupport, strWebmaster As String 'see web.config to change this
        strCompany = System.Configuration.ConfigurationSettings.AppSettings("CompanyName")
        Dim strSales As String = System.Configuration.ConfigurationSettings.AppSettings("SalesEmail")
        Dim tags(14, 1) As String
        Dim strBody As String
        strAdmin = System.Configuration.ConfigurationSettings.AppSettings("Administrator")
        Dim strDefaultStyleSheet As String

        strSupport = System.Configuration.ConfigurationSettings.AppSettings("SupportEmail")
        strWebmaster = System.Configuration.ConfigurationSettings.AppSettings("Webmaster")
        strDefaultStyleSheet = System.Configuration.ConfigurationSettings.AppSettings("DefaultStyleSheet")

        'Let set up the possible values for replacing tags for the email template

        '1. [USERNAME]
        '2. [PASSWORD]
        '3. [USERACODE] -from tbl_Memberships
        '4. [LASTNAME]
        '5. [FIRSTNAME]
        '6. [USEREMAIL]
        '7. [SALESEMAIL] -variable above
        '8. [SUPPORTEMAIL]   -class variable
        '9. [COMPANYNAME]    -class variable
        '10. [WEBMASTER]      -class variable
        '11. [ADMINISTRATOR]  -class variable
        '12. [DEFAULTSTYLESHEET]

        'OKAY, lets replace
        'Set string array for the possible replacement values for tags
        'tag and values will depend if template is for page data entry eg Registration 
        'or login data from session instance or email, etc,etc 
        'Values come when passed and tags are used depending on the function
        'or application. CHANGE VARIABLES ACCORDINGLY SO MAKES SENSE
        'strings to replace are in array below

        'get info from table

        strSQL = "Select ActivationCode, EmailAddress, UserName, Password, Title, FirstName, MiddleName, LastName" & _
               " From tbl_Memberships Inner Join tbl_AccountDetails On tbl_AccountDetails.UserID = tbl_Memberships.UserID" & _
               " Where UserName = @UserName"

        Dim userParams(0) As SqlParameter
        userParams(0) = New SqlParameter("@UserName", SqlDbType.NVarChar)
        userParams(0).Value = If(RecieverEmail, "")

        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, userParams)

        If dr.Read Then 'User record has been found
            'Replace values in tags with data
            '1. [FIRSTNAME]
            If Not IsDBNull(dr.Item("FirstName")) Then
                tags(0, 0) = dr.Item("FirstName") 'Set array element to the data value to replace the tag (1dim ) 
                tags(0, 1) = "[FIRSTNAME]"       'Assign tag for value to replace
            End If

            '2. [MIDDLENAME]
            If Not IsDBNull(dr.Item("MiddleName")) Then
                tags(1, 0) = dr.Item("MiddleName") 'Set array element to the data value to replace the tag (1dim ) 
                tags(1, 1) = "[MIDDLENAME]"       'Assign tag for value to replace
            Else
                tags(1, 0) = ""
                tags(1, 1) = "[MIDDLENAME]"
            End If

            '3. [LASTNAME]
            If Not IsDBNull(dr.Item("LastName")) Then
                tags(2, 0) = dr.Item("LastName") 'Set array element to the data value to replace the tag (1dim ) 
                tags(2, 1) = "[LASTNAME]"       'Assign tag for value to replace
            End If

            '4. [USERNAME]
            If Not IsDBNull(dr.Item("UserName")) Then
                tags(3, 0) = dr.Item("UserName") 'Set array element to the data value to replace the tag (1dim ) 
                tags(3, 1) = "[USERNAME]"       'Assign tag for value to replace
            End If

            '5. [USEREMAIL]
            If Not IsDBNull(dr.Item("EmailAddress")) Then
                tags(4, 0) = dr.Item("EmailAddress") 'Set array element to the data value to replace the tag (1dim ) 
                tags(4, 1) = "[USEREMAIL]"       'Assign tag for value to replace
            End If

            '6 [PASSWORD]
            If Not IsDBNull(dr.Item("Password")) Then
                tags(5, 0) = dr.Item("Password") 'Set array element to the data value to replace the tag (1dim ) 
                tags(5, 1) = "[PASSWORD]"       'Assign tag for value to replace
            End If

            '7 [USERACODE]
            If Not IsDBNull(dr.Item("Activationcode")) Then
                tags(6, 0) = dr.Item("ActivationCode") 'Set array element to the data value to replace the tag (1dim ) 
                tags(6, 1) = "[USERACODE]"       'Assign tag for value to replace
            End If


            '8 [TITLE]
            If Not IsDBNull(dr.Item("Title")) Then
                tags(7, 0) = dr.Item("Title") 'Set array element to the data value to replace the tag (1dim ) 
                tags(7, 1) = "[TITLE]"       'Assign tag for value to replace
            End If


        End If

        dr.Close()
        dr = Nothing


        tags(8, 0) = strCompany
        tags(8, 1) = "[COMPANYNAME]"


        tags(9, 0) = strSales
        tags(9, 1) = "[SALESEMAIL]"

        tags(10, 0) = strSupport
        tags(10, 1) = "[SUPPORTEMAIL]"

        tags(11, 0) = strWebmaster
        tags(11, 1) = "[WEBMASTER]"

        tags(12, 0) = strAdmin
        tags(12, 1) = "[ADMINISTRATOR]"


        tags(13, 0) = strDefaultStyleSheet
        tags(13, 1) = "[DEFAULTSTYLESHEET]"


        tags(14, 0) = Home
        tags(14, 1) = "[HOMEPAGE]"
        strBody = strBodyMessage
        'now repeat for element in array
        For k = 0 To 14
            strBody = Replace(strBody, tags(k, 1), (tags(k, 0)))
        Next
        'Return form with updated content
        ReplaceTags = strBody

    End Function

    Public Function SendEmailTo()
        'Package to send email looks as follows:
        Quiksoft.EasyMail.SMTP.License.Key = "<EASYMAIL_LICENSE_KEY>"
        'sends to one person, if you want to send more, use an arraylist
        'The message to be sent
        Dim Msg As New Quiksoft.EasyMail.SMTP.EmailMessage()
        Msg.From.Email = _strFromEmail 'system email address
        Msg.From.Name = _strFromName 'sender name ie.. [company] Admin ?

        If LCase(_strRecipientType) = "to" Then
            Msg.Recipients.Add(_strRecipientEmail, _strRecipientName, RecipientType.To)
        Else 'assume cc 
            Msg.Recipients.Add(_strRecipientEmail, _strRecipientName, RecipientType.CC)
        End If

        Msg.Subject = _strSubject
        'Determine if html or text and set body
        If LCase(Trim(_strEmailFormat)) = "html" Then
            Msg.BodyParts.Add(_strMessage, BodyPartFormat.HTML)
        Else
            Msg.BodyParts.Add(_strMessage, BodyPartFormat.Plain)
        End If

        Dim smtp As New Quiksoft.EasyMail.SMTP.SMTP()
        smtp.SMTPServers.Add(strMailServer) 'set in web.config
        'send the email
        If Not IsNothing(smtp) Then
            smtp.Send(Msg)
        End If

    End Function

End Class
