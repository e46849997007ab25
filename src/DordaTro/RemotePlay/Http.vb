Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Collections.Specialized
Imports log4net.Core.Level
Imports Newtonsoft.Json
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Net.Cache
Imports System.Security.Cryptography
Imports System.Web
Imports Newtonsoft.Json.Serialization
Imports System.Text

Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Namespace DordaTro.RemotePlay
    Partial Public Class Http

        Public logger As log4net.ILog
        Shared serverCertificate As X509Certificate2 = Nothing

        Public Property Cookies As CookieCollection = New CookieCollection
        Private ReadOnly myPool As MicroThreadPool = New MicroThreadPool()
        Private myIsRunning As Boolean
        Private myServer As TcpListener
        Private Event OnData As Action(Of Byte(), Integer)

        'tunable
        Dim myPort As Integer = 80

        Public LameList As New List(Of Mp3Listener)
        Public settings As RemoteServerSettings
        Public advd As LivewireAdvertismentClient
        'this is a list of ecs devices that are connected
        Public RPProList As List(Of CCUtilities.TCP_Client) 'list of devices
        Public site As String
        Public debug As String
        Public Event RestartServices As RestartServicesEventHandler
        Public Event runDeviceUpdate As runDeviceUpdateEventHandler
        Public Event ReloadWebService As ReloadWebServiceEventHandler
        Public db As LiteDB.LiteDatabase

        Public useSsl As Boolean = False
        Public ws As websocket
        Dim httpsv As HttpServer = Nothing


        Public backupserver As deviceBackup
        Public federationManager As FederationManager = Nothing

        Dim terminals As Dictionary(Of String, AxiaDeviceManagementPattern)

        Private ReadOnly myExitEvent As New ManualResetEvent(False)

        Public Event requestDeviceUpdate As requestDeviceUpdateEventHandler
        Public Event requestDeviceDownload As requestDeviceDownloadEventHandler
        Public Event SendEmail As EventHandler(Of TaskStatusChangedEventArgs)
        ''' <summary>
        ''' Stores the shared collaborators, builds the WebSocketSharp server on
        ''' settings.webservport, wires the GET, POST and DELETE handlers, registers the socket
        ''' services and starts listening. The useSsl field is copied from settings.usessl. The
        ''' useSSL parameter only decides whether the listener itself is created secure.
        ''' </summary>
        Sub New(ByRef rp_pro_clients As List(Of CCUtilities.TCP_Client), site As String, ByVal db As LiteDB.LiteDatabase, ByVal settings As RemoteServerSettings, ByRef ws As websocket, ByRef terminals As Dictionary(Of String, AxiaDeviceManagementPattern), ByVal useSSL As Boolean, Optional cert As X509Certificate2 = Nothing)
            Me.settings = settings
            Me.site = site
            Me.RPProList = rp_pro_clients
            Me.db = db
            Me.ws = ws
            Me.useSsl = settings.usessl
            Me.terminals = terminals
            ' A secure listener needs both the flag and a certificate. If either is missing, the
            ' server falls back to plain HTTP on the same port.
            If useSSL And Not cert Is Nothing Then
                httpsv = New HttpServer(settings.webservport, True)
            Else
                httpsv = New HttpServer(settings.webservport)
                useSSL = False
            End If
            ' Static files are looked up under a www folder beside the executable. ProcessDelete's
            ' fallback resolves request paths against this root through TryReadFile.
            httpsv.DocumentRootPath = AppDomain.CurrentDomain.BaseDirectory & "\www"
            AddHandler httpsv.OnGet, AddressOf ProcessGet
            AddHandler httpsv.OnPost, AddressOf ProcessPost
            AddHandler httpsv.OnDelete, AddressOf ProcessDelete
            If Not cert Is Nothing Then
                httpsv.SslConfiguration.ServerCertificate = cert
                ' Only TLS 1.2 is enabled, so clients limited to older protocol versions cannot
                ' complete the handshake.
                httpsv.SslConfiguration.EnabledSslProtocols = SslProtocols.Tls12
            End If
            ' Each path's factory creates a new behaviour instance per connection. /opus and
            ' /api/stream both use rpsocket but are separate services with separate session lists.
            ' The byte broadcast, GetWebsocketSessions and ExpireSession only look at /opus.
            httpsv.AddWebSocketService(Of rpsocket)("/opus", Function() New rpsocket(settings))
            httpsv.AddWebSocketService(Of rpsocket)("/api/stream", Function() New rpsocket(settings))
            httpsv.AddWebSocketService(Of rpsocketdevicemgmt)("/", Function() New rpsocketdevicemgmt())
            httpsv.AddWebSocketService(Of rpsocketLinear)("/wav", Function() New rpsocketLinear(settings))
            httpsv.AddWebSocketService(Of rpsocketftp)("/ftpmanagement", Function() New rpsocketftp())
            ' Start comes last so every handler and socket service is in place before the first
            ' request can arrive.
            httpsv.Start()
        End Sub

        ''' <summary>
        ''' Text goes to each session of the root service, which is the rpsocketdevicemgmt service.
        ''' Sessions on the audio and FTP paths do not receive it. The messages are sent one at a
        ''' time.
        ''' </summary>
        Public Sub BroadcastMessage(ByVal message As String)
            If httpsv.WebSocketServices("/") IsNot Nothing Then
                For i As Integer = 0 To httpsv.WebSocketServices("/").Sessions.Count - 1
                    httpsv.WebSocketServices("/").Sessions.Sessions(i).Context.WebSocket.Send(message)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Handles HTTP DELETE for two routes. Any request that leaves data empty is treated as a
        ''' static file request, and gets a 404 with an empty body if no such file exists.
        ''' </summary>
        Private Sub ProcessDelete(sender As Object, e As HttpRequestEventArgs)
            Dim data As Byte() = Nothing
            Dim req As WebSocketSharp.Net.HttpListenerRequest = e.Request


            Dim cookie As New ExtendedCookie With {.cookie = req.Cookies}

            Dim res As New DordaTroHttpListnerResponse(e.Response)
            Dim reqpath = req.RawUrl
            ' CORS headers must be added before the response is closed, so this runs before any
            ' route logic.
            AllowOwnOrigin(req, res)
            ' Runs before the login checks below, which take the same cookie wrapper.
            readCookies(cookie)
            'findes the body data of the post
            Dim body As Stream = req.InputStream
            Dim reader As New System.IO.StreamReader(body)

            ' Contains, not StartsWith, so any path that includes this segment anywhere takes this
            ' branch.
            If reqpath.Contains("/deletefirmware") Then
                ' A request that is not logged in leaves data as Nothing and drops through to the
                ' static file lookup further down.
                If checkIsLoggedIn(cookie) Then
                    ' Path.GetFileName strips any directory part from the name parameter, so
                    ' "../x.bin" becomes "x.bin" and the delete stays inside the firmware folder.
                    ' A logged-in non-admin skips the delete but still receives the index page.
                    If checkIsLoggedInandAdmin(cookie) Then File.Delete(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "firmware", Path.GetFileName(req.QueryString("name"))))
                    Dim content = sendIndexPageLoggedIn(cookie.user.Username, Nothing)
                    data = System.Text.Encoding.UTF8.GetBytes(content)
                End If
            ElseIf reqpath.StartsWith("/api/federation/servers") Then
                ' Both an admin cookie and a configured federation manager are required. If either
                ' is missing the caller gets a 401, even an admin on a server with no manager.
                If checkIsLoggedInandAdmin(cookie) AndAlso federationManager IsNot Nothing Then
                    Dim serverguid As String = req.QueryString("guid")
                    If Not String.IsNullOrEmpty(serverguid) Then
                        federationManager.RemoveServer(serverguid)
                        ' The JSON content type is set only on this success path. The 400 and 401
                        ' bodies go out without it.
                        res.listenerResponse.ContentType = "application/json"
                        data = System.Text.Encoding.UTF8.GetBytes("{""status"":""removed""}")
                    Else
                        res.listenerResponse.StatusCode = 400
                        data = System.Text.Encoding.UTF8.GetBytes("{""error"":""Missing guid parameter""}")
                    End If
                Else
                    res.listenerResponse.StatusCode = 401
                    data = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")
                End If
            End If

            ' The raw URL, query string included, is used as the file path for the fallback read.
            If data Is Nothing Then
                If Not e.TryReadFile(reqpath, data) Then
                    res.listenerResponse.StatusCode = 404
                    data = New Byte() {}
                End If
            End If
            ' The length is set before Close so the client knows the body size. A 404 sends length
            ' 0.
            res.listenerResponse.ContentLength64 = data.Length
            res.listenerResponse.Close(data, True)
        End Sub

        ''' <summary>The pages are served from this server, so only its own origin is allowed credentials.</summary>
        Private Sub AllowOwnOrigin(req As WebSocketSharp.Net.HttpListenerRequest, res As DordaTroHttpListnerResponse)
            ' Option Compare Text makes this = case-insensitive, so an Origin differing only in
            ' letter case from the request's scheme, host and port still matches. Requests without
            ' an Origin header get no CORS headers at all.
            Dim origin = req.Headers("Origin")
            If Not String.IsNullOrWhiteSpace(origin) AndAlso origin = req.Url.GetLeftPart(UriPartial.Authority) Then
                res.listenerResponse.AddHeader("Access-Control-Allow-Origin", origin)
                res.listenerResponse.AddHeader("Access-Control-Allow-Methods", "GET, POST, OPTIONS, DELETE")
                res.listenerResponse.AddHeader("Access-Control-Allow-Headers", "Content-Type, Authorization")
                res.listenerResponse.AddHeader("Access-Control-Allow-Credentials", "true")
            End If
        End Sub

        Public Sub BroadcastMessage(ByVal message As Byte())
            ' Binary frames go to every /opus session through the library's own Broadcast.
            httpsv.WebSocketServices("/opus").Sessions.Broadcast(message)
        End Sub

        Public Function GetWebsocketSessions() As IEnumerable(Of IWebSocketSession)
            ' Returns the library's session collection for /opus directly, not a copy made here.
            Return httpsv.WebSocketServices("/opus").Sessions.Sessions
        End Function

        Public Sub ExpireSession(guid As String)
            ' ToList takes a snapshot first, so sessions closing inside the loop do not change the
            ' sequence being walked. Every session with a matching _guid is closed, not just the
            ' first.
            For Each session In httpsv.WebSocketServices("/opus").Sessions.Sessions.ToList()
                ' The cast relies on the /opus factory in the constructor creating only rpsocket
                ' instances.
                If TryCast(session, rpsocket)._guid = guid Then
                    session.Context.WebSocket.Close()
                End If
            Next
        End Sub

        ''' <summary>
        ''' 64 random bytes from the cryptographic generator, Base64-encoded. 64 bytes make 22
        ''' four-character groups, giving 88 characters ending in "==". With no As clause the result
        ''' is typed Object.
        ''' </summary>
        Public Function GetApiSecret()
            Dim rng As RandomNumberGenerator = New RNGCryptoServiceProvider()
            Dim secret As Byte() = New Byte(64 - 1) {}

            rng.GetBytes(secret)

            Return Convert.ToBase64String(secret)
        End Function

        ''' <summary>
        ''' Same scheme as GetApiSecret with 256 bytes. 256 = 85 × 3 + 1, so the result is 86
        ''' groups, or 344 characters ending in "==".
        ''' </summary>
        Public Function GetAccessToken()
            Dim rng As RandomNumberGenerator = New RNGCryptoServiceProvider()
            Dim token As Byte() = New Byte(256 - 1) {}

            rng.GetBytes(token)

            Return Convert.ToBase64String(token)
        End Function

        ''' <summary>
        ''' Admins get a JSON array of API users. Everyone else gets Nothing, which the caller must
        ''' be ready to handle.
        ''' </summary>
        Private Function GetClientKeys(cookie As ExtendedCookie)
            If checkIsLoggedInandAdmin(cookie) Then
                ' In LiteDB, Query.All(-1) walks the collection in descending _id order. Skip 0
                ' and limit 100 then keep at most 100 documents, and only those are sorted by
                ' ClientID.
                Dim users = db.GetCollection(Of apiuser)("apiusers").Find(LiteDB.Query.All(-1), 0, 100).OrderBy(Function(x) x.ClientID)
                Dim output As New JArray
                For i As Integer = 0 To users.Count - 1
                    Dim user As New JObject
                    ' Only these five properties are copied into the output, so no other field of
                    ' apiuser reaches the client.
                    user.Add("_guid", users(i)._guid)
                    user.Add("Id", users(i).Id)
                    user.Add("ClientID", users(i).ClientID)
                    user.Add("Read", users(i).Read)
                    user.Add("Write", users(i).Write)
                    output.Add(user)
                Next
                ' The error callback marks every serialization error as handled, so a member that
                ' fails to serialize is skipped instead of failing the request. Property selection
                ' is left to IgnoreGuidsResolver.
                Return JsonConvert.SerializeObject(output, Formatting.Indented, New JsonSerializerSettings() With {.ContractResolver = New IgnoreGuidsResolver(), .Error = Sub(serializer As Object, err As Newtonsoft.Json.Serialization.ErrorEventArgs)
                                                                                                                                                                            err.ErrorContext.Handled = True
                                                                                                                                                                        End Sub})
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing when the request has no body. Otherwise it reads the whole body using
        ''' the request's declared encoding.
        ''' </summary>
        Private Function GetRequestPostData(request As WebSocketSharp.Net.HttpListenerRequest) As String
            If (Not request.HasEntityBody) Then
                Return Nothing
            End If

            ' The Using blocks dispose the input stream, so the body can only be read once per
            ' request.
            Using body As System.IO.Stream = request.InputStream
                Using reader As System.IO.StreamReader = New System.IO.StreamReader(body, request.ContentEncoding)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Handles the API GET routes and always closes the response itself. With no As clause it
        ''' returns Object, and the value is always Nothing.
        ''' </summary>
        Public Function ProcessApiGet(req As WebSocketSharp.Net.HttpListenerRequest, res As WebSocketSharp.Net.HttpListenerResponse)
            Dim data As Byte() = Nothing

            ' Every "/api" occurrence is removed, so "/api/encoders" becomes "/encoders".
            ' String.Equals is ordinal and ignores Option Compare Text, and RawUrl keeps the query
            ' string, so "/api/encoders?x=1" or "/API/encoders" do not match.
            If req.RawUrl.Replace("/api", "").Equals("/encoders") Then
                Dim postData = GetRequestPostData(req)
                If Not postData Is Nothing Then
                    Dim values As NameValueCollection = HttpUtility.ParseQueryString(postData)
                End If

                Dim output As Object = Nothing
                res.StatusCode = 200
                ' SerializeObject(Nothing) yields the text null, so the response body is the four
                ' bytes of that JSON literal.
                data = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(output))
            End If



            ' Every request is answered. Unmatched routes get a zero-length body with the default
            ' status.
            If data IsNot Nothing Then
                res.ContentLength64 = data.Length
                res.Close(data, True)
            Else
                res.ContentLength64 = 0
                res.Close()
            End If


            Return Nothing
        End Function

        Public Function ProcessApiPost(req As WebSocketSharp.Net.HttpListenerRequest, res As WebSocketSharp.Net.HttpListenerResponse)
            Dim data As Byte() = Nothing
            ' Routes are matched the same way as in ProcessApiGet: "/api" is removed, then an
            ' exact, case-sensitive comparison is made against the rest, query string included.
            Dim route As String = req.RawUrl.Replace("/api", "")
            If route.Equals("/packagercontrol") Then

            ElseIf route.Equals("/getpathfindercorepropertytree") Then
                Dim postData = GetRequestPostData(req)
                If Not postData Is Nothing Then
                    Dim values As NameValueCollection = HttpUtility.ParseQueryString(postData)
                End If

            ElseIf route.Equals("/setmetadata") Then

            End If


            ' The response is closed on every path, with a zero-length body when data is still
            ' Nothing.
            If data IsNot Nothing Then
                res.ContentLength64 = data.Length
                res.Close(data, True)
            Else
                res.ContentLength64 = 0
                res.Close()
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads Settings.xml from the application folder, overwrites the text of each known
        ''' globalSettings node from settings and backupserver, and saves the file back in place.
        ''' backupserver must be set before the call, because its fields are read unconditionally.
        ''' </summary>
        Public Sub SaveSettings()
            Dim settingsDoc = New System.Xml.XmlDocument()
            settingsDoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/webPort") Is Nothing Then
                ' The first seven nodes are only updated if they already exist. Values are
                ' converted to text implicitly, so numbers become digits and Booleans become True
                ' or False.
                settingsDoc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = settings.webservport
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/axiaBindAddress") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/axiaBindAddress").InnerText = settings.axiabind
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/siteName") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/siteName").InnerText = settings.site
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/controlPort") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/controlPort").InnerText = settings.ctlport
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/useSSL") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = settings.usessl
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/sslCertPath") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = settings.sslcertpath
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/sslCertPass") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = settings.sslpassword
            End If
            ' From here on, a missing node is created with Utils.CreateSetting and appended under
            ' globalSettings. That path needs the globalSettings node itself to exist, or
            ' SelectSingleNode returns Nothing and AppendChild fails.
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/deviceBackup") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/deviceBackup").InnerText = backupserver.enabled
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("deviceBackup", backupserver.enabled, settingsDoc))
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/deviceBackupFrequency") Is Nothing Then
                ' CInt stores the backup frequency as whole-number text, in both the update branch
                ' and the append branch.
                settingsDoc.SelectSingleNode("/configuration/globalSettings/deviceBackupFrequency").InnerText = CInt(backupserver.freq)
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("deviceBackupFrequency", CInt(backupserver.freq), settingsDoc))
            End If

            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/defaultDeviceUsername") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/defaultDeviceUsername").InnerText = settings.defaultusername
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("defaultDeviceUsername", settings.defaultusername, settingsDoc))
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/defaultDevicePassword") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/defaultDevicePassword").InnerText = settings.defaultpassword
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("defaultDevicePassword", settings.defaultpassword, settingsDoc))
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/allowGuestLogin") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/allowGuestLogin").InnerText = settings.allowGuestLogin
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("allowGuestLogin", settings.allowGuestLogin, settingsDoc))
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/purgeBackups") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/purgeBackups").InnerText = settings.purgeBackups
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("purgeBackups", settings.purgeBackups, settingsDoc))
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/purgeLogs") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/purgeLogs").InnerText = settings.purgeLogs
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("purgeLogs", settings.purgeLogs, settingsDoc))
            End If
            If Not settingsDoc.SelectSingleNode("/configuration/globalSettings/language") Is Nothing Then
                settingsDoc.SelectSingleNode("/configuration/globalSettings/language").InnerText = settings.language
            Else
                settingsDoc.SelectSingleNode("/configuration/globalSettings").AppendChild(Utils.CreateSetting("language", settings.language, settingsDoc))
            End If
            ' Nodes not touched above keep their existing text, because the whole loaded document
            ' is written back to the same path.
            settingsDoc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
        End Sub
    End Class
End Namespace
