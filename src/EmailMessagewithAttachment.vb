Imports MimeKit

Public Class EmailMessagewithAttachment
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public username As String = ""
    Public password As String = ""
    Public msg As New MimeMessage
    Public mailfrom As String = ""

    Public Sub New(server As String, port As String, sendto As List(Of String), sendfrom As String, body As String, subject As String)
        ' Any exception, such as a Nothing recipient list or an address that does not parse,
        ' goes to the caller, so no half-built message is handed back.
        Try
            mailfrom = sendfrom
            Me.server = server
            Me.port = port

            ' The HTML body sits inside a multipart/mixed part, which can hold further parts such
            ' as attachments.
            Dim builder = New BodyBuilder With {.HtmlBody = body}
            Dim mixedPart = New Multipart("mixed")
            mixedPart.Add(builder.ToMessageBody)
            Me.msg.Body = mixedPart

            Me.msg.Subject = subject
            Me.msg.From.Add(New MailboxAddress("Remote Play", sendfrom))
            For i = 0 To sendto.Count - 1
                ' Recipients get an empty display name.
                Me.msg.To.Add(New MailboxAddress("", sendto(i)))
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
