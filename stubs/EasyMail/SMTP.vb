' Stand-in for the commercial Quiksoft.EasyMail.SMTP component (not served by any package registry).
' Only the members SendEmail.vb uses. SMTP.Send hands the message to System.Net.Mail, which sends it
' to the first server in SMTPServers ("host" or "host:port"). License.Key is only held.
Imports System.Net.Mail

Namespace Quiksoft.EasyMail.SMTP

    Public Enum RecipientType
        [To]
        CC
    End Enum

    Public Enum BodyPartFormat
        HTML
        Plain
    End Enum

    Public Class License
        Public Shared Key As String
    End Class

    Public Class Address
        Public Email As String
        Public Name As String
    End Class

    Public Class Recipients
        Inherits List(Of KeyValuePair(Of Address, RecipientType))

        Public Overloads Sub Add(ByVal email As String, ByVal name As String, ByVal type As RecipientType)
            MyBase.Add(New KeyValuePair(Of Address, RecipientType)(New Address With {.Email = email, .Name = name}, type))
        End Sub
    End Class

    Public Class BodyParts
        Inherits List(Of KeyValuePair(Of String, BodyPartFormat))

        Public Overloads Sub Add(ByVal text As String, ByVal format As BodyPartFormat)
            MyBase.Add(New KeyValuePair(Of String, BodyPartFormat)(text, format))
        End Sub
    End Class

    Public Class EmailMessage
        Public ReadOnly From As New Address()
        Public ReadOnly Recipients As New Recipients()
        Public ReadOnly BodyParts As New BodyParts()
        Public Subject As String
    End Class

    Public Class SMTP
        Public ReadOnly SMTPServers As New List(Of String)

        Public Sub Send(ByVal message As EmailMessage)
            Dim strServer() As String = SMTPServers(0).Split(":"c)
            Dim objMail As New MailMessage()
            objMail.From = New MailAddress(message.From.Email, message.From.Name)
            For Each objRecipient As KeyValuePair(Of Address, RecipientType) In message.Recipients
                Dim objAddress As New MailAddress(objRecipient.Key.Email, objRecipient.Key.Name)
                If objRecipient.Value = RecipientType.To Then objMail.To.Add(objAddress) Else objMail.CC.Add(objAddress)
            Next
            objMail.Subject = message.Subject
            If message.BodyParts.Count > 0 Then
                objMail.Body = message.BodyParts(0).Key
                objMail.IsBodyHtml = (message.BodyParts(0).Value = BodyPartFormat.HTML)
            End If
            Using objClient As New SmtpClient(strServer(0), If(strServer.Length > 1, CInt(strServer(1)), 25))
                objClient.Send(objMail)
            End Using
        End Sub
    End Class

End Namespace
