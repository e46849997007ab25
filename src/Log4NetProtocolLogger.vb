' Adapts MailKit's protocol logging to a log4net ILog: connects, client traffic and server traffic
' are each written at Info level as ASCII text, and client text has authentication secrets masked
' when the client has set a detector.
Imports System.Text
Imports log4net
Imports MailKit

Public Class Log4NetProtocolLogger
    Implements IProtocolLogger

    Private ReadOnly _logger As ILog

    ''' <summary>
    ''' Logs once per construction, so each test email adds a creation line.
    ''' </summary>
    Public Sub New(logger As ILog)
        _logger = logger
        _logger.Info("[RemotePlay] - [SMTP Logger] Creating Logger")
    End Sub

    ' Set by the SmtpClient; LogClient masks the credentials it finds in the AUTH exchange.
    Public Property AuthenticationSecretDetector As IAuthenticationSecretDetector Implements IProtocolLogger.AuthenticationSecretDetector

    Public Sub LogConnect(uri As Uri) Implements IProtocolLogger.LogConnect
        _logger.Info("[RemotePlay] - [SMTP Logger] Connecting to: " + uri.ToString())
    End Sub

    Public Sub LogClient(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogClient
        If (buffer Is Nothing) Then
            Throw New ArgumentNullException("buffer")
        End If
        ' ASCII maps one byte to one character, so a secret's buffer index minus offset is its
        ' string index: offset 10 and a secret at 15 of length 4 replace characters 5 to 8 with
        ' eight asterisks.
        Dim value As String = System.Text.Encoding.ASCII.GetString(buffer, offset, count)
        If AuthenticationSecretDetector IsNot Nothing Then
            ' From the last secret back, so the earlier indexes stay valid.
            For Each secret In AuthenticationSecretDetector.DetectSecrets(buffer, offset, count).Reverse()
                value = value.Remove(secret.StartIndex - offset, secret.Length).Insert(secret.StartIndex - offset, "********")
            Next
        End If
        _logger.Info("[RemotePlay] - [SMTP Client] : " + value)
    End Sub

    Public Sub LogServer(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogServer
        If (buffer Is Nothing) Then
            Throw New ArgumentNullException("buffer")
        End If
        Dim value As String = System.Text.Encoding.ASCII.GetString(buffer, offset, count)
        _logger.Info("[RemotePlay] - [SMTP Server] : " + value)
    End Sub

    ''' <summary>
    ''' Nothing to release; the ILog is not owned here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
