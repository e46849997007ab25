' Stand-in for the CCUtilities library's TCP_Client, which can't be had here: one connected Windows
' client on the control port. Lines are sent with real socket writes. Only the members RemotePlayServer uses.
Imports System.Net.Sockets

Namespace CCUtilities
    Public Class TCP_Client
        Private Shared ReadOnly Connected As New List(Of TCP_Client)

        Public currentsourcename As String = ""
        Public currentsource As String = ""
        Public clientaddress As String
        Public _guid As String = Guid.NewGuid.ToString
        Public Event Disconnected(client As TCP_Client)

        Private ReadOnly _client As TcpClient
        Private ReadOnly _stream As NetworkStream

        Public Sub New(client As TcpClient)
            _client = client
            _stream = client.GetStream()
            clientaddress = client.Client.RemoteEndPoint.ToString
            SyncLock Connected
                Connected.Add(Me)
            End SyncLock
            Dim t As New Threading.Thread(AddressOf WaitForClose) With {.IsBackground = True}
            t.Start()
        End Sub

        ''' <summary>Sends msg to client, or to every connected client when client is Nothing.</summary>
        Public Shared Sub broadcastmessage(msg As String, client As TCP_Client)
            Dim targets As List(Of TCP_Client)
            SyncLock Connected
                targets = If(client Is Nothing, Connected.ToList, New List(Of TCP_Client) From {client})
            End SyncLock
            Dim bytes = Text.Encoding.UTF8.GetBytes(msg)
            For Each c In targets
                Try
                    SyncLock c._stream
                        c._stream.Write(bytes, 0, bytes.Length)
                    End SyncLock
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                    c.Close()
                End Try
            Next
        End Sub

        Public Sub Close()
            SyncLock Connected
                If Not Connected.Remove(Me) Then Return
            End SyncLock
            _client.Close()
            RaiseEvent Disconnected(Me)
        End Sub

        Private Sub WaitForClose()
            Dim buf(1023) As Byte
            Try
                While _stream.Read(buf, 0, buf.Length) > 0
                End While
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
            Close()
        End Sub
    End Class
End Namespace
