Imports System.Globalization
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
    ''' Signs the client in the ways rpsocket accepts (JSESSIONID cookie, username and password,
    ''' Bearer header or Authorization cookie, token in the query); only an admin with the device
    ''' management licence gets through, anyone else is told why and closed.
    ''' </summary>
    Friend Shared Function Admit(ctx As WebSocketSharp.Net.WebSockets.WebSocketContext) As Boolean
        Dim db = RpServer.settings.db
        Dim user As rpuser = Nothing
        Dim name = ctx.QueryString("username")
        If Not String.IsNullOrWhiteSpace(name) Then
            user = db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals(name))
            If user IsNot Nothing AndAlso Not String.Equals(PasswordHash.Decode(user.Password), ctx.QueryString("password"), StringComparison.Ordinal) Then user = Nothing
        End If
        Dim header = If(ctx.Headers("Authorization"), "")
        Dim cookie = Uri.UnescapeDataString(If(ctx.CookieCollection("Authorization")?.Value, ""))
        For Each sessionId In {ctx.CookieCollection("JSESSIONID")?.Value, If(header.StartsWith("Bearer "), header.Substring(7).Trim, Nothing),
                               If(cookie.StartsWith("Bearer "), cookie.Substring(7).Trim, Nothing), ctx.QueryString("token")}
            If user IsNot Nothing OrElse String.IsNullOrWhiteSpace(sessionId) Then Continue For
            Dim rpcookie = Utils.getTokenBySessionID(db, sessionId)
            Dim expiry As DateTime
            If rpcookie Is Nothing OrElse rpcookie.IsExpired OrElse Not DateTime.TryParseExact(rpcookie.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture,
                    DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, expiry) OrElse expiry <= DateTime.UtcNow Then Continue For
            user = If(Utils.getUserFromSessionID(db, sessionId), Utils.getAdGroupFromSessionID(db, sessionId))
        Next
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
