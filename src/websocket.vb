' Runs a WebSocketSharp server on every local address at one port, with a single service at "/"
' that makes a new rpsocket for each connection. The constructor builds the server, and any
' failure is logged and leaves server as Nothing. listen must be called afterwards to start
' accepting connections. The other methods all work on the "/" sessions and do nothing, or return
' an empty list, while server is Nothing.
Option Compare Text

Imports WebSocketSharp
Imports WebSocketSharp.Net
Imports WebSocketSharp.Server

Public Class websocket
    Public server As WebSocketServer
    Public sslcert As String = ""
    Public usessl As Boolean = False
    Public sslpass As String = ""
    Public port As Integer = 5000
    Public tlli As Licence

    Sub New(port As Integer, settings As RemoteServerSettings)
        sslcert = settings.sslcertpath
        sslpass = settings.sslpassword
        usessl = settings.usessl
        Me.port = port

        Try
            Dim cert = Utils.TryLoadCert(settings)

            ' The server is secure only when usessl is set and a certificate actually loaded, so a
            ' failed load silently falls back to plain WebSocket.
            server = New WebSocketServer(System.Net.IPAddress.Any, port, If(cert IsNot Nothing, usessl, False))
            If server.IsSecure And cert IsNot Nothing Then
                server.SslConfiguration.ServerCertificate = cert
            End If

            server.AddWebSocketService(Of rpsocket)("/", Function() As rpsocket
                                                             Dim wsock = New rpsocket(settings)

                                                             ' Every cookie on the handshake request is copied
                                                             ' into the response, and returning True accepts the
                                                             ' handshake whatever cookies arrive.
                                                             wsock.CookiesValidator = Function(req As CookieCollection, res As CookieCollection)
                                                                                          For Each cooky As Cookie In req
                                                                                              res.Add(cooky)
                                                                                          Next

                                                                                          Return True
                                                                                      End Function
                                                             Return wsock
                                                         End Function)
        Catch ex As Exception
            settings.logger?.Error("Websocket server on port " & port & " not made: " & ex.Message)
        End Try


    End Sub


    Sub listen()
        ' The server stays Nothing if construction threw, so listen and the others then do nothing.
        If server IsNot Nothing Then
            server.Start()
        End If
    End Sub

    Sub StopListening()
        server?.Stop()
    End Sub

    Sub BroadcastMessage(message As Byte())

        server?.WebSocketServices.Item("/").Sessions.Broadcast(message)


    End Sub

    Function GetWebsocketSessions() As IEnumerable(Of IWebSocketSession)

        ' If server is Nothing, the null-conditional chain yields Nothing and an empty sequence is
        ' returned instead.
        Return If(server?.WebSocketServices.Item("/").Sessions.Sessions, Enumerable.Empty(Of IWebSocketSession)())
    End Function

    Sub ExpireSession(guid As String)
        If server Is Nothing Then Exit Sub
        ' Closing a session takes it out of the list, so the loop runs from the end.
        For x = server.WebSocketServices.Item("/").Sessions.Sessions.Count - 1 To 0 Step -1
            ' Option Compare Text makes this guid comparison case-insensitive.
            If TryCast(server.WebSocketServices.Item("/").Sessions.Sessions(x), rpsocket)._guid = guid Then

                server.WebSocketServices.Item("/").Sessions.Sessions(x).Context.WebSocket.Close()
            End If
        Next

    End Sub


End Class
