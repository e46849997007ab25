Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp.Server

Namespace DordaTro.RemotePlay
    Partial Public Class Http

        ''' <summary>
        ''' Called when a HTTP POST is made to the server: the login, the API token and every change made
        ''' from the pages. JSON routes answer 401 when the session may not make the change.
        ''' </summary>
        Private Sub ProcessPost(sender As Object, e As HttpRequestEventArgs)
            ' Most routes leave data as Nothing and set page or answer instead. Only /testemail
            ' fills data directly, and the block after the Try picks the body from page first,
            ' then answer, then data.
            Dim data As Byte() = Nothing
            Dim req As WebSocketSharp.Net.HttpListenerRequest = e.Request

            ' readCookies runs on this wrapper before any route is checked, so the login checks
            ' below see the session carried by this request's cookies.
            Dim cookie As New ExtendedCookie With {.cookie = req.Cookies}

            Dim res As New DordaTroHttpListnerResponse(e.Response)
            ' The query string is cut off before matching, so "/getcerts?activate=3" takes the
            ' /getcerts branch. The query values are still read later through req.QueryString.
            Dim reqpath = req.RawUrl.Split("?"c)(0)
            AllowOwnOrigin(req, res)
            readCookies(cookie)

            ' Every path in this list needs an admin session. "/api/federation/servers" starts
            ' with "/api/", so it is excluded from the general API branch and falls through to the
            ' admin check instead.
            Dim adminRoutes = {"/users", "/customlists", "/serversettings", "/testemail", "/getcerts", "/getapikeys", "/api/federation/servers", "/getdevicebackup", "/getFirmware", "/getdeviceschedules"}
            Dim page As String = Nothing
            Dim answer As String = Nothing
            Dim reload As Boolean = False, restart As Boolean = False
            ' The body is read lazily, only by routes that call body(), and a missing body becomes
            ' "". /getFirmware and /getcerts never call it, because they read the raw upload from
            ' req.InputStream themselves.
            Dim body = Function() If(GetRequestPostData(req), "")
            Try
                If reqpath = "/" Or reqpath = "/login.html" Then
                    page = processLoginForm(body(), Nothing, res)
                ElseIf reqpath = "/guestlogin" Then
                    ' With guest login switched off, the login page is returned with the error
                    ' text in place of signing anyone in.
                    page = If(settings.allowGuestLogin, GuestLogin(res), sendLoginFormError(Nothing, "Guest Login Disabled"))
                ElseIf reqpath = "/logout" Then
                    ' The session is expired only when the request carried a session id. The
                    ' JSESSIONID cookie is blanked either way, and the login page is returned.
                    If cookie.sessionid IsNot Nothing Then ExpireSession(cookie)
                    res.listenerResponse.AppendCookie(New WebSocketSharp.Net.Cookie("JSESSIONID", ""))
                    page = sendLoginForm()
                ElseIf reqpath = "/oauth/token" Then
                    ' The token request body is form-urlencoded (client_id=...&client_secret=...),
                    ' so it is parsed into name/value pairs rather than JSON.
                    answer = IssueToken(HttpUtility.ParseQueryString(body()), res)
                ElseIf reqpath = "/getuserpresets" Then
                    ' Refuse sets the status code and returns error JSON, so an unauthorised call
                    ' still goes out through the normal answer path.
                    answer = If(checkIsLoggedIn(cookie), SavePresets(cookie, body(), res), Refuse(res, 401, "Unauthorized"))
                ElseIf reqpath.StartsWith("/api/") AndAlso Not adminRoutes.Contains(reqpath) Then
                    ' The checks short-circuit in order: session, then a Bearer token with the
                    ' Write right, then Basic auth. ProcessApiPost writes its own response, so the
                    ' Return skips the shared ending below.
                    If checkIsLoggedIn(cookie) OrElse CheckBearerToken(req, "Write").isSuccess OrElse AuthenticateFromBasicAuth(req) Then
                        ProcessApiPost(req, res.listenerResponse)
                        Return
                    End If
                    answer = Refuse(res, 401, "Unauthorized")
                ElseIf adminRoutes.Contains(reqpath) AndAlso Not checkIsLoggedInandAdmin(cookie) Then
                    answer = Refuse(res, 401, "Unauthorized")
                ElseIf reqpath = "/users" Then
                    ' The trailing names are the only properties the body may set, and the first
                    ' one is required when adding.
                    answer = PostRecord(Of rpuser)(JObject.Parse(body()), res, "users", "Username", "Password", "isAdmin", "adUser", "adGroup", "localSources")
                ElseIf reqpath = "/customlists" Then
                    answer = PostRecord(Of RPList)(JObject.Parse(body()), res, "customlists", "ListName", "TreeList", "AllowedUsers")
                ElseIf reqpath = "/getdevicebackup" Then
                    answer = PostRecord(Of RPDeviceCred)(JObject.Parse(body()), res, "devicebackup", "DeviceIP", "DeviceName", "User", "Password")
                ElseIf reqpath = "/getapikeys" Then
                    answer = PostRecord(Of apiuser)(JObject.Parse(body()), res, "apiusers", "ClientID", "Read", "Write")
                ElseIf reqpath = "/serversettings" Then
                    ' reload and restart are passed ByRef and acted on only after the response has
                    ' been sent.
                    answer = SaveServerSettings(JObject.Parse(body()), reload, restart)
                ElseIf reqpath = "/testemail" Then
                    ' The content type is set here because data is filled directly; the final
                    ' block then neither overwrites it nor answers 404.
                    res.listenerResponse.ContentType = "text/plain"
                    data = System.Text.Encoding.UTF8.GetBytes(Helpers.TestEmail())
                ElseIf reqpath = "/getcerts" Then
                    answer = PostCertificate(req, res, reload)
                ElseIf reqpath = "/api/federation/servers" Then
                    answer = PostFederatedServer(JObject.Parse(body()), res)
                ElseIf reqpath = "/getFirmware" Then
                    ' GetFileName strips any directory part of the name, so the file lands
                    ' directly in the firmware folder. A missing name query gives Nothing, which
                    ' GetFileName returns unchanged.
                    Dim name = Path.GetFileName(req.QueryString("name"))
                    If name Is Nothing Then
                        answer = Refuse(res, 400, "Missing file name")
                    Else
                        Dim firmwareFolder As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "firmware")
                        ' CreateDirectory does nothing when the folder already exists.
                        Directory.CreateDirectory(firmwareFolder)
                        ' An existing file of the same name is overwritten. ContentLength64 tells
                        ' the reader how many body bytes to take.
                        File.WriteAllBytes(Path.Combine(firmwareFolder, name), GetUploadDataFile(req.InputStream, req.ContentLength64).ToArray)
                        answer = New JObject From {{"status", "uploaded"}, {"Name", name}}.ToString
                    End If
                ElseIf reqpath = "/getdeviceschedules" Then
                    answer = RequestDeviceTask(JObject.Parse(body()), res)
                End If
            Catch ex As Exception When TypeOf ex Is JsonException Or TypeOf ex Is FormatException
                answer = Refuse(res, 400, ex.Message)
            Catch ex As Exception
                logger.Error("ProcessPost " & reqpath & ": " & ex.Message, ex)
                answer = Refuse(res, 500, ex.Message)
            End Try

            ' A route that sets none of page, answer or data, such as a POST to an unlisted path,
            ' gets an empty 404.
            If page IsNot Nothing Then
                res.listenerResponse.ContentType = "text/html"
                data = System.Text.Encoding.UTF8.GetBytes(page)
            ElseIf answer IsNot Nothing Then
                res.listenerResponse.ContentType = "application/json"
                data = System.Text.Encoding.UTF8.GetBytes(answer)
            ElseIf data Is Nothing Then
                res.listenerResponse.StatusCode = 404
                data = New Byte() {}
            End If
            ' Content-Length is always set to the exact body size before the bytes are sent and
            ' the response is closed.
            res.listenerResponse.ContentLength64 = data.Length
            res.listenerResponse.Close(data, True)

            ' Raised after the answer is sent: the handlers stop this web server or the services.
            If reload Then RaiseEvent ReloadWebService()
            If restart Then RaiseEvent RestartServices()
        End Sub

        ''' <summary>
        ''' The refusal body is {"error": message}. The caller must still return this string as its
        ''' answer for it to be sent.
        ''' </summary>
        Private Function Refuse(res As DordaTroHttpListnerResponse, status As Integer, message As String) As String
            res.listenerResponse.StatusCode = status
            Return New JObject From {{"error", message}}.ToString
        End Function

        ''' <summary>
        ''' Adds ("action":"add"), changes ("update", by Id) or deletes ("delete", by Id) a record of the
        ''' collection, copying the named fields given in the body (an add needs the first); Password is
        ''' stored encoded, and a new API client gets its secret here. A user's sessions end when the user
        ''' is changed or deleted.
        ''' </summary>
        Private Function PostRecord(Of T As New)(j As JObject, res As DordaTroHttpListnerResponse, collection As String, ParamArray fields As String()) As String
            Dim col = db.GetCollection(Of T)(collection)
            ' Any action other than add, update or delete ends in the "Missing action" refusal
            ' below.
            Dim action = j.Value(Of String)("action")
            Dim rec As Object
            If action = "add" Then
                ' For example, {"action":"add"} posted to /users with no Username gives 400
                ' "Missing Username".
                If String.IsNullOrEmpty(j.Value(Of String)(fields(0))) Then Return Refuse(res, 400, "Missing " & fields(0))
                rec = New T
            ElseIf action = "update" Or action = "delete" Then
                ' rec is declared Object, so members such as Username, Id and Password are bound
                ' late, at run time, against whichever record type T is.
                rec = col.FindById(j.Value(Of Integer)("Id"))
                If rec Is Nothing Then Return Refuse(res, 404, "Not found")
                ' Sessions are ended before the record changes, so an updated or deleted user must
                ' sign in again.
                If TypeOf rec Is rpuser Then expireSessionfromUser(rec.Username)
                If action = "delete" Then
                    col.Delete(CInt(rec.Id))
                    Return New JObject From {{"status", "deleted"}, {"Id", CInt(rec.Id)}}.ToString
                End If
            Else
                Return Refuse(res, 400, "Missing action")
            End If

            For Each field In fields
                ' Keys absent from the body leave the stored value unchanged, so an update can
                ' send only the fields it changes.
                If j(field) Is Nothing Then Continue For
                If field = "Password" Then
                    ' An empty password keeps the stored hash, so an edit form can leave the
                    ' password blank.
                    If j.Value(Of String)(field) <> "" Then rec.Password = PasswordHash.Encode(j.Value(Of String)(field))
                Else
                    ' Other fields are set by reflection on a property with exactly the field's
                    ' name, converted to that property's type.
                    Dim prop = GetType(T).GetProperty(field)
                    prop.SetValue(rec, j(field).ToObject(prop.PropertyType))
                End If
            Next
            ' sendIndexPageLoggedIn calls AllowedUsers.Contains on every list, so a list is never
            ' saved with AllowedUsers left as Nothing.
            If TypeOf rec Is RPList AndAlso rec.AllowedUsers Is Nothing Then rec.AllowedUsers = New String() {}
            Dim answer As New JObject From {{"status", "updated"}}
            If action = "add" Then
                ' The secret is generated only on add and returned once in this answer; an update
                ' never changes it here.
                If TypeOf rec Is apiuser Then
                    rec.Secret = GetApiSecret()
                    answer("ClientID") = CStr(rec.ClientID)
                    answer("Secret") = CStr(rec.Secret)
                End If
                col.Insert(DirectCast(rec, T))
                answer("status") = "added"
            Else
                col.Update(DirectCast(rec, T))
            End If
            answer("Id") = CInt(rec.Id)
            Return answer.ToString
        End Function

        ''' <summary>
        ''' OAuth2 client credentials: an API client trades its ClientID and Secret for a Bearer token
        ''' (an RPCookie that CheckBearerToken accepts until it expires).
        ''' </summary>
        Private Function IssueToken(values As Specialized.NameValueCollection, res As DordaTroHttpListnerResponse) As String
            Dim clientid = values("client_id")
            Dim secret = values("client_secret")
            If String.IsNullOrEmpty(clientid) OrElse String.IsNullOrEmpty(secret) Then Return Refuse(res, 400, "invalid_request")
            ' String.Equals is an exact, case-sensitive match, unlike the = comparisons under
            ' Option Compare Text.
            Dim client = db.GetCollection(Of apiuser)("apiusers").FindOne(Function(x) x.ClientID.Equals(clientid))
            ' An unknown client and a wrong secret give the same invalid_client answer.
            If client Is Nothing OrElse Not secret.Equals(client.Secret) Then Return Refuse(res, 401, "invalid_client")

            ' The lifetime is in seconds and is reported unchanged as expires_in.
            Dim lifetime As Integer = 3600
            ' The token copies the client's Read and Write rights. The expiry is UTC in invariant
            ' form, so a token issued at 10:00:00 UTC gets "...T11:00:00Z".
            Dim token As New RPCookie With {.Username = client.ClientID, .SessionID = GetAccessToken(), .Read = client.Read, .Write = client.Write,
                .Expirey = Date.UtcNow.AddSeconds(lifetime).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)}
            ' Tokens are kept in the same "cookies" collection as browser sessions.
            db.GetCollection(Of RPCookie)("cookies").Insert(token)
            Return New JObject From {{"access_token", token.SessionID}, {"token_type", "Bearer"}, {"expires_in", lifetime}}.ToString
        End Function

        ''' <summary>
        ''' Signs in as the non-admin user "guest" (made on first use) through the login itself, with a
        ''' password that is new each time.
        ''' </summary>
        Private Function GuestLogin(res As DordaTroHttpListnerResponse) As String
            Dim col = db.GetCollection(Of rpuser)("users")
            ' getUserFromCookie is used here only as a lookup by name. An existing guest record is
            ' reused, otherwise a new one is built.
            Dim guest = If(getUserFromCookie("guest"), New rpuser With {.Username = "guest"})
            Dim password = Guid.NewGuid.ToString
            ' The flags are reset on every guest login, so the guest account never keeps admin or
            ' AD rights set on it elsewhere.
            guest.isAdmin = False : guest.adUser = False : guest.adGroup = False
            guest.Password = PasswordHash.Encode(password)
            ' An Id of 0 marks a record that has not been stored yet.
            If guest.Id = 0 Then col.Insert(guest) Else col.Update(guest)
            ' The login goes through the normal form handler with a form-encoded body. The GUID
            ' holds only hex digits and hyphens, so it needs no escaping.
            Return processLoginForm("member_name=guest&member_password=" & password, Nothing, res)
        End Function

        ''' <summary>
        ''' Saves the logged-in user's presets (a JSON array) where GET /getuserpresets reads them.
        ''' </summary>
        Private Function SavePresets(cookie As ExtendedCookie, body As String, res As DordaTroHttpListnerResponse) As String
            ' The parse only validates the body. Invalid JSON throws and becomes a 400 in
            ' ProcessPost, and the raw text is what gets stored.
            JArray.Parse(body)
            Dim user = getUserFromCookie(cookie.user.Username)
            If user IsNot Nothing Then
                user.presets = body
                db.GetCollection(Of rpuser)("users").Update(user)
            ElseIf Utils.getAdGroupFromSessionID(db, cookie) IsNot Nothing Then
                Dim col = db.GetCollection(Of aduserpreset)("aduserpresets")
                Dim preset = If(col.FindOne(Function(x) x.Username.Equals(cookie.user.Username)), New aduserpreset With {.Username = cookie.user.Username})
                preset.presets = body
                If preset.Id = 0 Then col.Insert(preset) Else col.Update(preset)
            Else
                Return Refuse(res, 404, "Not found")
            End If
            Return "{""status"":""saved""}"
        End Function

        ''' <summary>
        ''' Changes the settings named in the body (the names GET /serversettings uses), writes them with
        ''' SaveSettings and the e-mail settings to EmailSettings.json beside the program. A new port or SSL
        ''' setting needs the web server reloaded, a new bind address or control port the services restarted.
        ''' </summary>
        Private Function SaveServerSettings(j As JObject, ByRef reload As Boolean, ByRef restart As Boolean) As String
            ' The old values are captured first, so the comparison at the end can tell whether a
            ' reload or restart is needed.
            Dim oldPort = settings.webservport, oldSsl = settings.usessl, oldBind = settings.axiabind, oldCtl = settings.ctlport
            ' Each key is optional, and only the keys present in the body change their setting.
            If j("serverport") IsNot Nothing Then settings.webservport = j.Value(Of Integer)("serverport")
            If j("axiabind") IsNot Nothing Then settings.axiabind = j.Value(Of String)("axiabind")
            If j("controlport") IsNot Nothing Then settings.ctlport = j.Value(Of String)("controlport")
            If j("sitename") IsNot Nothing Then settings.site = j.Value(Of String)("sitename")
            If j("defaultusername") IsNot Nothing Then settings.defaultusername = j.Value(Of String)("defaultusername")
            If j("defaultpassword") IsNot Nothing Then settings.defaultpassword = j.Value(Of String)("defaultpassword")
            If j("purgeBackups") IsNot Nothing Then settings.purgeBackups = j.Value(Of Integer)("purgeBackups")
            If j("purgeLogs") IsNot Nothing Then settings.purgeLogs = j.Value(Of Integer)("purgeLogs")
            If j("allowGuestLogin") IsNot Nothing Then settings.allowGuestLogin = j.Value(Of Boolean)("allowGuestLogin")
            If j("language") IsNot Nothing Then settings.language = j.Value(Of String)("language")
            If j("usessl") IsNot Nothing Then settings.usessl = j.Value(Of Boolean)("usessl")
            ' The backup server is updated live as well as in the settings, and the next run time
            ' is recomputed when the frequency changes.
            If j("devicebackup") IsNot Nothing Then
                backupserver.enabled = j.Value(Of Boolean)("devicebackup")
                settings.devicebackup = backupserver.enabled
            End If
            If j("devicebackupfrequency") IsNot Nothing Then
                backupserver.freq = j.Value(Of Integer)("devicebackupfrequency")
                settings.devicebackupfrequency = backupserver.freq
                backupserver.nextruntime = backupserver.getNextRunTime
            End If
            If j("emailSettings") IsNot Nothing Then
                ' The e-mail settings are replaced wholesale by the object in the body and written
                ' at once, separately from SaveSettings.
                mailsettings = j("emailSettings").ToObject(Of EmailSettings)()
                File.WriteAllText(Path.Combine(My.Application.Info.DirectoryPath, "EmailSettings.json"), JsonConvert.SerializeObject(mailsettings, Formatting.Indented))
            End If
            SaveSettings()
            ' For example, changing serverport from 80 to 443 sets reload, and ProcessPost then
            ' raises ReloadWebService after answering.
            reload = settings.webservport <> oldPort OrElse settings.usessl <> oldSsl
            restart = settings.axiabind <> oldBind OrElse settings.ctlport <> oldCtl
            Return "{""status"":""saved""}"
        End Function

        ''' <summary>
        ''' ?name=FILE&amp;password=PW with the certificate file as the body: keeps the file beside the
        ''' program and stores its sslcertificates record. ?activate=Id makes that certificate the one
        ''' TryLoadCert opens for HTTPS.
        ''' </summary>
        Private Function PostCertificate(req As WebSocketSharp.Net.HttpListenerRequest, res As DordaTroHttpListnerResponse, ByRef reload As Boolean) As String
            Dim col = db.GetCollection(Of sslcertificates)("sslcertificates")
            If req.QueryString("activate") IsNot Nothing Then
                Dim active = col.FindById(CInt(req.QueryString("activate")))
                If active Is Nothing Then Return Refuse(res, 404, "Not found")
                For Each cert In col.FindAll.ToList
                    ' Every stored certificate is rewritten, so only the chosen one is marked
                    ' active.
                    cert.isActive = cert.Id = active.Id
                    col.Update(cert)
                Next
                settings.sslcertpath = active.Filename
                ' The stored password is decoded so the settings hold what is needed to open the
                ' file. SSL is switched on and the web server reloaded.
                settings.sslpassword = PasswordHash.Decode(active.Password)
                settings.usessl = True
                SaveSettings()
                reload = True
                Return "{""status"":""activated""}"
            End If

            Dim name = Path.GetFileName(req.QueryString("name"))
            If name Is Nothing Then Return Refuse(res, 400, "Missing file name")
            ' A missing password is treated as "", which is used both to open the file and to
            ' build the stored record.
            Dim password = If(req.QueryString("password"), "")
            Dim bytes = GetUploadDataFile(req.InputStream, req.ContentLength64).ToArray
            Dim x509 As X509Certificate2
            Try
                ' The certificate is opened before anything is written, so a file that fails to
                ' open is never saved.
                x509 = New X509Certificate2(bytes, password, X509KeyStorageFlags.Exportable)
            Catch ex As System.Security.Cryptography.CryptographicException
                Return Refuse(res, 400, "Certificate did not open: " & ex.Message)
            End Try
            ' A file of the same name beside the program is overwritten.
            File.WriteAllBytes(Path.Combine(My.Application.Info.DirectoryPath, name), bytes)
            Dim usage = x509.Extensions.OfType(Of X509KeyUsageExtension).FirstOrDefault
            Dim record As New sslcertificates With {.Filename = name, .Password = PasswordHash.Encode(password),
                .CommonName = x509.GetNameInfo(X509NameType.SimpleName, False),
                .Organization = System.Text.RegularExpressions.Regex.Match(x509.Subject, "(?:^|,\s*)O=([^,]*)").Groups(1).Value,
                .Issuer = x509.Issuer, .IssueDate = x509.NotBefore, .ExpirationDate = x509.NotAfter,
                .KeyUsage = If(usage Is Nothing, "", usage.KeyUsages.ToString), .EncryptionStrength = x509.PublicKey.Key.KeySize,
                .SignatureAlgorithm = x509.SignatureAlgorithm.FriendlyName, .SerialNumber = x509.SerialNumber,
                .Status = If(x509.NotAfter > Date.Now, "Valid", "Expired")}
            col.Insert(record)
            ' The answer is the stored record serialized through IgnoreGuidsResolver.
            Return JsonConvert.SerializeObject(record, New JsonSerializerSettings With {.ContractResolver = New IgnoreGuidsResolver()})
        End Function

        ''' <summary>
        ''' Adds a federated server, or changes the one whose guid is given.
        ''' </summary>
        Private Function PostFederatedServer(j As JObject, res As DordaTroHttpListnerResponse) As String
            ' Without a federation manager the request is refused with 401 rather than failing.
            If federationManager Is Nothing Then Return Refuse(res, 401, "Unauthorized")
            ' The whole body is mapped onto a FederatedServer; a "guid" key turns the request into
            ' an update of that server.
            Dim server = j.ToObject(Of FederatedServer)()
            If j("guid") IsNot Nothing Then
                server._guid = j.Value(Of String)("guid")
                If Not settings.federatedServers.Exists(Function(s) s.Server._guid = server._guid) Then Return Refuse(res, 404, "Not found")
                federationManager.UpdateServer(server)
                Return New JObject From {{"status", "updated"}, {"guid", server._guid}}.ToString
            End If
            ' Name and Url are required only when adding.
            If String.IsNullOrEmpty(server.Name) OrElse String.IsNullOrEmpty(server.Url) Then Return Refuse(res, 400, "Missing name or url")
            federationManager.AddServer(server)
            Return New JObject From {{"status", "added"}, {"guid", server._guid}}.ToString
        End Function

        ''' <summary>
        ''' Hands a device task to the start's handlers: "update" (kind firmware, xml or restore, with its
        ''' payload), "download" (a config backup) or "run".
        ''' </summary>
        Private Function RequestDeviceTask(j As JObject, res As DordaTroHttpListnerResponse) As String
            Dim ip = j.Value(Of String)("ip")
            Dim kind = j.Value(Of String)("kind")
            ' With no startTime the task is requested for the current time.
            Dim startTime = If(j("startTime") Is Nothing, Date.Now, j.Value(Of Date)("startTime"))
            If Not Utils.IsValidIPAddress(ip) Then Return Refuse(res, 400, "Missing ip")
            Select Case j.Value(Of String)("action")
                Case "update"
                    If Not {"firmware", "xml", "restore"}.Contains(kind) OrElse String.IsNullOrEmpty(j.Value(Of String)("payload")) Then Return Refuse(res, 400, "Missing kind or payload")
                    RaiseEvent requestDeviceUpdate(ip.Trim, kind, j.Value(Of String)("payload"), startTime)
                Case "download"
                    RaiseEvent requestDeviceDownload(ip.Trim, startTime)
                Case "run"
                    RaiseEvent runDeviceUpdate(ip.Trim)
                Case Else
                    Return Refuse(res, 400, "Missing action")
            End Select
            ' The answer only confirms that the event was raised; the work itself is done by the
            ' event handlers.
            Return "{""status"":""requested""}"
        End Function
    End Class
End Namespace
