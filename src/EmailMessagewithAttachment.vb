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
        ' Any exception ends construction early, leaving msg with only the parts set before it.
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

        End Try
    End Sub
End Class
