' Builds a MimeMessage with an HTML body, a subject, a fixed sender display name and one recipient
' per address, and keeps the server and port strings beside it for the code that sends it.
Imports System.Net.Mail
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports MailKit

Public Class Email

End Class

Public Class EmailMessage
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public username As String = ""
    Public password As String = ""
    Public msg As New MimeMessage
    Public mailfrom As String = ""


    Public Sub New(server As String, port As String, sendto As List(Of String), sendfrom As String, body As String, subject As String)
        mailfrom = sendfrom
        Me.server = server
        Me.port = port

        Dim builder As BodyBuilder = New BodyBuilder()
        builder.HtmlBody = body

        msg.Body = builder.ToMessageBody
        msg.Subject = subject
        msg.From.Add(New MailboxAddress("Remote Play", sendfrom))
        For i = 0 To sendto.Count - 1
            ' Each recipient gets an empty display name; an empty sendto list leaves To empty.
            msg.To.Add(New MailboxAddress("", sendto(i)))
        Next

    End Sub
End Class
