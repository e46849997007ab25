Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The device-management websocket ("/"): an admin's view of the task list. On opening it sends
''' TaskManager.ToJson, and again after every message; {"remove": guid} first removes that task. Task
''' status changes reach it through Http.BroadcastMessage/BroadcastMessageDeviceManagement.
''' </summary>
Public Class rpsocketdevicemgmt
    Inherits WebSocketSharp.Server.WebSocketBehavior

    Private allowed As Boolean = False

    ''' <summary>
    ''' Signs the client in with a username and password in the query, or else with the page's
    ''' session cookie (JSESSIONID, read as Http reads it); only an admin with the device management
    ''' licence gets through, anyone else is told why and closed.
    ''' </summary>
    Friend Shared Function Admit(ctx As WebSocketSharp.Net.WebSockets.WebSocketContext) As Boolean
        Dim user As rpuser = Nothing
        Dim name = ctx.QueryString("username")
        If Not String.IsNullOrWhiteSpace(name) Then
            user = RpServer.settings.db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals(name))
            If user IsNot Nothing AndAlso Not String.Equals(PasswordHash.Decode(user.Password), ctx.QueryString("password"), StringComparison.Ordinal) Then user = Nothing
        Else
            Dim cookie As New DordaTro.RemotePlay.ExtendedCookie With {.cookie = ctx.CookieCollection}
            If DeviceManagement.server.readCookies(cookie) Then user = cookie.user
        End If
        If user Is Nothing OrElse Not user.isAdmin Then
            ctx.WebSocket.Send("Authentication failed.")
        ElseIf Not EPLicence.DeviceMgmt Then
            ctx.WebSocket.Send("No Valid Licence found for Device Management")
        Else
            Return True
        End If
        ctx.WebSocket.Close()
        Return False
    End Function

    Protected Overrides Sub OnOpen()
        allowed = Admit(Context)
        If allowed Then Send(RpServer.taskManager.ToJson)
    End Sub

    Protected Overrides Sub OnMessage(e As WebSocketSharp.MessageEventArgs)
        If Not allowed Then Return
        Try
            Dim guid = JObject.Parse(e.Data).Value(Of String)("remove")
            If guid IsNot Nothing AndAlso RpServer.taskManager.RemoveTaskByGuid(guid) Then
                RpServer.settings.db.GetCollection(Of ITask)("deviceSchedule").DeleteMany(LiteDB.Query.EQ("Guid", guid))
            End If
        Catch ex As JsonException
        End Try
        Send(RpServer.taskManager.ToJson)
    End Sub
End Class

''' <summary>
''' The firmware websocket (/ftpmanagement), admitted as rpsocketdevicemgmt. {"deviceType": type}
''' answers with the DeviceFTPResult listing that type's updates; {"download": file name} then
''' downloads one into the firmware folder, sending each UpdateFileDownloaded's UpdateInfo.
''' </summary>
Public Class rpsocketftp
    Inherits WebSocketSharp.Server.WebSocketBehavior

    Private allowed As Boolean = False
    Private result As DeviceFTPResult

    Protected Overrides Sub OnOpen()
        allowed = rpsocketdevicemgmt.Admit(Context)
    End Sub

    Protected Overrides Sub OnMessage(e As WebSocketSharp.MessageEventArgs)
        If Not allowed Then Return
        Try
            Dim msg = JObject.Parse(e.Data)
            Dim file = msg.Value(Of String)("download")
            If file IsNot Nothing AndAlso result IsNot Nothing Then
                Dim info = result.UpdatesAvailable.Find(Function(u) u.FileName = file)
                Task.Run(Sub() result.DownloadFile(info))
            Else
                result = DeviceManagement.ListUpdates(msg.Value(Of String)("deviceType"))
                AddHandler result.UpdateFileDownloaded, Sub(s, a) Send(JsonConvert.SerializeObject(New With {a.UpdateInfo, .Error = a.Exception?.Message}))
                Send(JsonConvert.SerializeObject(result))
            End If
        Catch ex As Exception
            Send("Error: " & ex.Message)
        End Try
    End Sub
End Class
