Option Compare Text

Imports LiteDB
Imports System.Net
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports log4net
Imports Newtonsoft.Json.Linq

Partial Public Class FederatedServer
    ''' <summary>
    ''' This value is the key in _clients, in the settings file and in every lookup by guid. A
    ''' new instance gets a fresh GUID, so loaded settings must overwrite it.
    ''' </summary>
    Public Property _guid As String = System.Guid.NewGuid.ToString
    Public Property Name As String = ""
    Public Property Url As String = ""
    Public Property ClientId As String = ""
    Public Property Secret As String = ""
    Public Property Enabled As Boolean = True
End Class

''' <summary>
''' Runtime state for a federated server - not persisted
''' </summary>
Partial Public Class FederatedServerState
    Public Property Server As FederatedServer
    Public Property AccessToken As String = ""
    Public Property TokenExpiry As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Nothing means no successful fetch yet, and hasCachedSources in the status list reports
    ''' exactly that.
    ''' </summary>
    Public Property CachedSources As String = Nothing  ' JSON array
    Public Property CachedCustomLists As String = Nothing  ' JSON array
    Public Property LastError As String = ""
    Public Property IsOnline As Boolean = False
End Class

''' <summary>
''' Manages OAuth authentication, API calls, and caching to a single remote server
''' </summary>
Public Class FederationClient

    Private _state As FederatedServerState
    Private _logger As ILog

    ' Shared HTTP client for all federation clients
    Private Shared _httpClient As HttpClient = Nothing
    Private Shared _httpClientLock As New Object

    Public Sub New(state As FederatedServerState, logger As ILog)
        _state = state
        _logger = logger

        ' Initialize shared HTTP client on first use
        SyncLock _httpClientLock
            ' The first constructor call creates the one HttpClient used by every server,
            ' under the lock. Its 5 second timeout applies to token requests and API calls
            ' alike, and an expired request throws TaskCanceledException.
            If _httpClient Is Nothing Then
                Dim handler As New HttpClientHandler With {
                    .AutomaticDecompression = System.Net.DecompressionMethods.GZip Or System.Net.DecompressionMethods.Deflate,
                    .UseCookies = False,
                    .Proxy = Nothing
                }
                _httpClient = New HttpClient(handler) With {
                    .Timeout = TimeSpan.FromSeconds(5)
                }
                ' Suppress Expect-100 continue for faster POST requests
                ServicePointManager.Expect100Continue = False
            End If
        End SyncLock
    End Sub

#Region "OAuth Authentication"

    ''' <summary>
    ''' Authenticate with the remote server using OAuth2 client credentials flow
    ''' </summary>
    Public Async Function AuthenticateAsync() As Task(Of Boolean)
        Try
            Dim server = _state.Server

            ' Build token request
            Dim request As New HttpRequestMessage(HttpMethod.Post, $"{server.Url}/oauth/token")
            request.Content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"grant_type", "client_credentials"},
                {"client_id", server.ClientId},
                {"client_secret", server.Secret}
            })

            Dim response = Await _httpClient.SendAsync(request).ConfigureAwait(False)
            Dim responseBody As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

            If Not response.IsSuccessStatusCode Then
                ' The response body is copied into LastError, which the status list and the
                ' connection test both report.
                _state.LastError = $"Auth failed: {response.StatusCode} - {responseBody}"
                _state.IsOnline = False
                _logger.Error($"[Federation] Authentication failed for {server.Name}: {_state.LastError}")
                Return False
            End If

            ' Parse token response: { "access_token": "...", "expires_in": 3600 }
            Dim tokenResponse = Newtonsoft.Json.Linq.JObject.Parse(responseBody)
            ' access_token is stored before expires_in is read. A missing field throws and is
            ' handled in the Catch below.
            _state.AccessToken = tokenResponse("access_token").ToString()
            Dim expiresIn = CInt(tokenResponse("expires_in"))

            ' Set expiry 60 seconds early to avoid edge cases
            _state.TokenExpiry = DateTime.Now.AddSeconds(expiresIn - 60)
            _state.IsOnline = True
            _state.LastError = ""

            _logger.Debug($"[Federation] Authenticated with {server.Name}, token expires in {expiresIn}s")
            Return True

        Catch ex As Exception
            _state.LastError = ex.Message
            _state.IsOnline = False
            _logger.Error($"[Federation] Authentication exception for {_state.Server.Name}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensure we have a valid token, refreshing if needed
    ''' </summary>
    Public Async Function EnsureAuthenticatedAsync() As Task(Of Boolean)
        ' An empty token or a passed expiry both trigger a fresh token request. Otherwise no
        ' request is made.
        If String.IsNullOrEmpty(_state.AccessToken) OrElse DateTime.Now >= _state.TokenExpiry Then
            Return Await AuthenticateAsync().ConfigureAwait(False)
        End If
        Return True
    End Function

#End Region

#Region "API Calls"

    ''' <summary>
    ''' Make an authenticated GET request
    ''' </summary>
    Private Async Function AuthenticatedGetAsync(endpoint As String) As Task(Of String)
        ' Nothing means the server could not be reached or rejected the call. Exceptions from
        ' SendAsync, such as a timeout, are not caught here; CaughtGetAsync catches them.
        If Not Await EnsureAuthenticatedAsync().ConfigureAwait(False) Then
            Return Nothing
        End If

        ' The stored Url is concatenated directly with the endpoint, so it must not end with
        ' "/".
        Dim request As New HttpRequestMessage(HttpMethod.Get, $"{_state.Server.Url}{endpoint}")
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _state.AccessToken)

        Dim response = Await _httpClient.SendAsync(request).ConfigureAwait(False)

        ' A request message can be sent only once, so the retry builds a new one with the
        ' refreshed token. The retry happens once; a second 401 falls through to the failure
        ' branch below and is logged.
        If response.StatusCode = HttpStatusCode.Unauthorized Then
            ' Token expired mid-flight, try once more
            _logger.Warn($"[Federation] Token rejected by {_state.Server.Name}, re-authenticating...")
            If Await AuthenticateAsync().ConfigureAwait(False) Then
                request = New HttpRequestMessage(HttpMethod.Get, $"{_state.Server.Url}{endpoint}")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _state.AccessToken)
                response = Await _httpClient.SendAsync(request).ConfigureAwait(False)
            Else
                Return Nothing
            End If
        End If

        If response.IsSuccessStatusCode Then
            Return Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
        Else
            Dim errorBody = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            _logger.Warn($"[Federation] API call failed for {_state.Server.Name}: {response.StatusCode} - {errorBody}")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Make an authenticated POST request with JSON body
    ''' </summary>
    Private Async Function AuthenticatedPostAsync(endpoint As String, jsonBody As String) As Task(Of String)
        If Not Await EnsureAuthenticatedAsync().ConfigureAwait(False) Then
            Return Nothing
        End If

        Dim request As New HttpRequestMessage(HttpMethod.Post, $"{_state.Server.Url}{endpoint}")
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _state.AccessToken)
        request.Content = New StringContent(jsonBody, Encoding.UTF8, "application/json")

        Dim response = Await _httpClient.SendAsync(request).ConfigureAwait(False)

        If response.StatusCode = HttpStatusCode.Unauthorized Then
            _logger.Warn($"[Federation] Token rejected by {_state.Server.Name}, re-authenticating...")
            If Await AuthenticateAsync().ConfigureAwait(False) Then
                ' The request and its JSON content are both rebuilt because the first message
                ' has already been sent. There is only one retry.
                request = New HttpRequestMessage(HttpMethod.Post, $"{_state.Server.Url}{endpoint}")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _state.AccessToken)
                request.Content = New StringContent(jsonBody, Encoding.UTF8, "application/json")
                response = Await _httpClient.SendAsync(request).ConfigureAwait(False)
            Else
                Return Nothing
            End If
        End If

        If response.IsSuccessStatusCode Then
            Return Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
        Else
            Dim errorBody = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            _logger.Warn($"[Federation] API call failed for {_state.Server.Name}: {response.StatusCode} - {errorBody}")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' AuthenticatedGetAsync; a request that throws (connection refused, timeout) sets IsOnline
    ''' False and LastError and gives Nothing.
    ''' </summary>
    Private Async Function CaughtGetAsync(endpoint As String) As Task(Of String)
        Try
            Return Await AuthenticatedGetAsync(endpoint).ConfigureAwait(False)
        Catch ex As Exception
            _state.LastError = ex.Message
            _state.IsOnline = False
            _logger.Error($"[Federation] {endpoint} failed for {_state.Server.Name}: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetch sources from the remote server
    ''' </summary>
    Public Async Function GetSourcesAsync() As Task(Of String)
        ' The cache changes only on success. On failure the previous cached sources stay as
        ' they were.
        Dim result = Await CaughtGetAsync("/sources").ConfigureAwait(False)
        If result IsNot Nothing Then
            _state.CachedSources = result
            _state.IsOnline = True
            _state.LastError = ""
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fetch custom lists from the remote server
    ''' </summary>
    Public Async Function GetCustomListsAsync() As Task(Of String)
        Dim result = Await CaughtGetAsync("/GetCustomLists").ConfigureAwait(False)
        If result IsNot Nothing Then
            _state.CachedCustomLists = result
            _state.IsOnline = True
            _state.LastError = ""
        End If
        Return result
    End Function

#End Region

#Region "Connection Test"

    ''' <summary>
    ''' Test connectivity to the remote server
    ''' </summary>
    Public Async Function TestConnectionAsync() As Task(Of JObject)
        Dim result As New JObject()
        result("serverName") = _state.Server.Name
        result("serverUrl") = _state.Server.Url

        Try
            ' Try to authenticate
            If Await AuthenticateAsync().ConfigureAwait(False) Then
                ' success and authenticated are true once the token is obtained, even if the
                ' sources fetch below fails.
                result("success") = True
                result("authenticated") = True
                result("isOnline") = True

                ' Try to fetch sources as additional verification
                Dim sourcesJson = Await GetSourcesAsync().ConfigureAwait(False)
                If sourcesJson IsNot Nothing Then
                    result("sourcesAvailable") = True
                Else
                    result("sourcesAvailable") = False
                End If
            Else
                result("success") = False
                result("authenticated") = False
                result("isOnline") = False
                result("error") = _state.LastError
            End If
        Catch ex As Exception
            result("success") = False
            result("authenticated") = False
            result("isOnline") = False
            result("error") = ex.Message
        End Try

        Return result
    End Function

#End Region

    ' Legacy streaming support - kept for future use if auth bypass is desired
    ' Currently streaming goes through proxy since frontend can't authenticate with Bearer tokens
#Region "URL Generation [LEGACY]"

    ''' <summary>
    ''' Generate a frontendtoken for the remote server (used by browser for GET requests)
    ''' This avoids cookie/CORS issues by passing token directly in the URL
    ''' </summary>
    Public Function GetFrontendToken() As String
        Dim secret = _state.Server.ClientId & ":" & _state.Server.Secret

        ' Add random bytes for nonce
        Dim randomBytes(19) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(randomBytes)
        End Using
        ' Twenty random bytes encode to 27 Base64 characters plus one "=". The characters "+",
        ' "/" and "=" are stripped, and the first 20 of those left are kept.
        Dim nonce = Convert.ToBase64String(randomBytes).Replace(" ", "").Replace("=", "").Replace("/", "").Replace("+", "").Replace("-", "").Replace("_", "").Substring(0, 20)

        ' The signed text is the ticks elapsed since a fixed date, as lowercase hex, then a
        ' space, then the nonce. Ticks are 100 ns units, so one second adds 10,000,000, which
        ' is "989680" in hex.
        Dim src = (System.DateTime.UtcNow.Ticks - New DateTime(2019, 4, 20).Ticks).ToString("x") & " " & nonce

        ' Use secret as key
        Dim key = System.Text.Encoding.ASCII.GetBytes(secret)
        Dim hashValue As Byte()
        Using myhmacsha1 As New System.Security.Cryptography.HMACSHA1(key), stream As New System.IO.MemoryStream(System.Text.Encoding.ASCII.GetBytes(src))
            hashValue = myhmacsha1.ComputeHash(stream)
        End Using
        Dim hashText As String = ConvertBytesToHex(hashValue)

        ' The token has the form "<hex ticks> <nonce> <hash>". HMAC-SHA1 gives 20 bytes, so
        ' the hash is 40 hex characters.
        Return src & " " & hashText
    End Function

    ''' <summary>
    ''' Generate authenticated URL for source thumbnail (JPEG)
    ''' </summary>
    Public Function GetSourceThumbUrl(mac As String) As String
        Dim token = GetFrontendToken()
        ' EscapeDataString turns the spaces in the token into %20. The mac value is inserted
        ' as given.
        Return $"{_state.Server.Url}/sourcethumb/{mac}.jpg?frontendtoken={System.Uri.EscapeDataString(token)}"
    End Function

    ''' <summary>
    ''' Generate authenticated URL for source preview (MP3 audio stream)
    ''' Note: This uses fire-and-forget trigger internally
    ''' </summary>
    Public Function GetSourcePreviewUrl(mac As String) As String
        Dim token = GetFrontendToken()
        Return $"{_state.Server.Url}/sourcepreview/{mac}.mp3?frontendtoken={System.Uri.EscapeDataString(token)}"
    End Function

    ''' <summary>
    ''' Generate authenticated URL for source WAV (high quality audio stream)
    ''' </summary>
    Public Function GetSourceWavUrl(mac As String) As String
        Dim token = GetFrontendToken()
        Return $"{_state.Server.Url}/wav/{mac}.wav?frontendtoken={System.Uri.EscapeDataString(token)}"
    End Function

    ''' <summary>
    ''' Generate authenticated URL for MP3 chunk (playback polling)
    ''' </summary>
    Public Function GetSourceMp3Url(mac As String, n As String) As String
        Dim token = GetFrontendToken()
        Return $"{_state.Server.Url}/sources/{mac}/mp3/{n}.mp3?frontendtoken={System.Uri.EscapeDataString(token)}"
    End Function

    Private Function ConvertBytesToHex(ByVal bytes As Byte()) As String
        Dim result As New System.Text.StringBuilder
        For Each b As Byte In bytes
            ' Hex drops the leading zero and uses uppercase, so each byte is padded and
            ' lowercased. For example, 10 becomes "A", then "0A", then "0a".
            result.Append(Hex(b).PadLeft(2, "0"c))
        Next b
        Return result.ToString().ToLower()
    End Function

#End Region

#Region "Disposal"

    ''' <summary>
    ''' This does nothing. The shared HttpClient is kept for the life of the process.
    ''' </summary>
    Public Sub Dispose()
        ' Token cleanup is handled in FederationManager
        ' No per-client HTTP client to dispose (shared static instance)
    End Sub

#End Region

End Class

''' <summary>
''' Manages multiple federated server connections
''' </summary>
Public Class FederationManager

    Private ReadOnly _settings As RemoteServerSettings
    Private ReadOnly _logger As ILog
    ''' <summary>
    ''' Holds a client only for enabled servers, keyed by _guid.
    ''' </summary>
    Private ReadOnly _clients As New Dictionary(Of String, FederationClient)

    Public Sub New(settings As RemoteServerSettings, logger As ILog)
        _settings = settings
        _logger = logger

        ' Create clients for all enabled federated servers from settings
        For Each state In _settings.federatedServers
            ' Disabled servers get no client, so aggregation and the per-server lookups skip
            ' them.
            If state.Server.Enabled Then
                _clients(state.Server._guid) = New FederationClient(state, logger)
            End If
        Next
    End Sub

#Region "Aggregated Lookups"

    ''' <summary>
    ''' Get aggregated sources from all servers (local + remote)
    ''' </summary>
    Public Function GetAggregatedSourcesAsync(localSourcesJson As String) As Task(Of String)
        Return GetAggregatedSourcesInternalAsync(localSourcesJson)
    End Function

    ''' <summary>
    ''' Get aggregated custom lists from all servers (local + remote)
    ''' </summary>
    Public Function GetAggregatedCustomListsAsync(localListsJson As String) As Task(Of String)
        Return GetAggregatedCustomListsInternalAsync(localListsJson)
    End Function

    ''' <summary>
    ''' Get status of all federated servers (for admin UI)
    ''' </summary>
    Public Function GetServerStatuses() As JArray
        Dim result As New JArray()

        For Each state In _settings.federatedServers
            Dim status As New JObject()
            status("guid") = state.Server._guid
            status("name") = state.Server.Name
            status("url") = state.Server.Url
            status("enabled") = state.Server.Enabled
            status("isOnline") = state.IsOnline
            ' If() guards against LastError having been set to Nothing.
            status("lastError") = If(state.LastError, "")
            status("hasCachedSources") = state.CachedSources IsNot Nothing
            result.Add(status)
        Next

        Return result
    End Function

#End Region

#Region "Server Management (for admin UI)"

    ''' <summary>
    ''' Add a new federated server
    ''' </summary>
    Public Sub AddServer(server As FederatedServer)
        ' The same state object is placed in the settings list and handed to the client, so
        ' the client's updates show up in GetServerStatuses. Adding a guid that already exists
        ' replaces its client, but leaves two list entries; Find returns the first of them.
        server.Url = server.Url.TrimEnd("/"c)
        Dim state As New FederatedServerState With {.Server = server}
        _settings.federatedServers.Add(state)

        If server.Enabled Then
            _clients(server._guid) = New FederationClient(state, _logger)
        End If

        SaveFederatedServersToXml()
    End Sub

    ''' <summary>
    ''' Remove a federated server
    ''' </summary>
    Public Sub RemoveServer(serverGuid As String)
        Dim serverState = _settings.federatedServers.Find(Function(s) s.Server._guid = serverGuid)
        If serverState IsNot Nothing Then
            ' An unknown guid still rewrites the settings file.
            _settings.federatedServers.Remove(serverState)
        End If

        If _clients.ContainsKey(serverGuid) Then
            _clients(serverGuid).Dispose()
            _clients.Remove(serverGuid)
        End If

        SaveFederatedServersToXml()
    End Sub

    ''' <summary>
    ''' Update a federated server's settings
    ''' </summary>
    Public Sub UpdateServer(updated As FederatedServer)
        Dim serverState = _settings.federatedServers.Find(Function(s) s.Server._guid = updated._guid)
        If serverState IsNot Nothing Then
            ' Preserve client_id/secret if not provided in update (to match existing pattern)
            If Not String.IsNullOrEmpty(updated.Name) Then serverState.Server.Name = updated.Name
            ' A trailing "/" is trimmed because endpoints are appended with a leading "/", as
            ' in AddServer.
            If Not String.IsNullOrEmpty(updated.Url) Then serverState.Server.Url = updated.Url.TrimEnd("/"c)
            If Not String.IsNullOrEmpty(updated.ClientId) Then serverState.Server.ClientId = updated.ClientId
            If Not String.IsNullOrEmpty(updated.Secret) Then serverState.Server.Secret = updated.Secret
            serverState.Server.Enabled = updated.Enabled

            ' Reset auth state when config changes
            serverState.AccessToken = ""
            serverState.TokenExpiry = DateTime.MinValue
            serverState.CachedSources = Nothing
            serverState.CachedCustomLists = Nothing
            serverState.LastError = ""
            serverState.IsOnline = False

            ' Recreate client if needed
            If _clients.ContainsKey(updated._guid) Then
                _clients(updated._guid).Dispose()
                _clients.Remove(updated._guid)
            End If

            ' A disabled server ends up with no client, so it drops out of aggregation and out
            ' of the per-server lookups.
            If updated.Enabled Then
                _clients(updated._guid) = New FederationClient(serverState, _logger)
            End If

            ' An unknown guid changes nothing and does not save.
            SaveFederatedServersToXml()
        End If
    End Sub

    ''' <summary>
    ''' Save federated servers to XML (called after add/remove/update)
    ''' </summary>
    Private Sub SaveFederatedServersToXml()
        Try
            Dim XMLDoc As New System.Xml.XmlDocument
            XMLDoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

            ' The existing remoteServers node is removed and rebuilt from memory. The new node
            ' is appended at the end of configuration, so its position in the file moves.
            Dim oldNode As System.Xml.XmlNode = XMLDoc.SelectSingleNode("/configuration/remoteServers")
            If oldNode IsNot Nothing Then
                oldNode.ParentNode.RemoveChild(oldNode)
            End If

            Dim newNode As System.Xml.XmlElement = XMLDoc.CreateElement("remoteServers")
            For Each state In _settings.federatedServers
                Dim serverNode = XMLDoc.CreateElement("server")
                Dim guidNode = XMLDoc.CreateElement("guid") : guidNode.InnerText = state.Server._guid : serverNode.AppendChild(guidNode)
                Dim nameNode = XMLDoc.CreateElement("name") : nameNode.InnerText = state.Server.Name : serverNode.AppendChild(nameNode)
                Dim urlNode = XMLDoc.CreateElement("url") : urlNode.InnerText = state.Server.Url : serverNode.AppendChild(urlNode)
                Dim clientIdNode = XMLDoc.CreateElement("clientId") : clientIdNode.InnerText = state.Server.ClientId : serverNode.AppendChild(clientIdNode)
                Dim secretNode = XMLDoc.CreateElement("secret") : secretNode.InnerText = state.Server.Secret : serverNode.AppendChild(secretNode)
                Dim enabledNode = XMLDoc.CreateElement("enabled") : enabledNode.InnerText = state.Server.Enabled.ToString.ToLower : serverNode.AppendChild(enabledNode)
                newNode.AppendChild(serverNode)
            Next

            Dim node As System.Xml.XmlNode = XMLDoc.SelectSingleNode("/configuration")
            ' If the file has no configuration root, the file is still saved, but without any
            ' server entries.
            If node IsNot Nothing Then
                node.AppendChild(newNode)
            End If
            XMLDoc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
        Catch ex As Exception
            _logger.Error($"[Federation] Failed to save federated servers to XML: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Server Test"

    ''' <summary>
    ''' Get a one-time login token for authenticating to a remote server's web UI
    ''' </summary>
    Public Async Function GetRemoteTokenAsync(serverGuid As String) As Task(Of JObject)
        ' Find uses string "=", which follows Option Compare Text, so the case of the guid is
        ' ignored here. The dictionary lookup below compares keys case-sensitively.
        Dim state = _settings.federatedServers.Find(Function(s) s.Server._guid = serverGuid)
        If state Is Nothing Then Return Nothing

        ' Get existing client
        Dim client As FederationClient = Nothing
        If _clients.ContainsKey(serverGuid) Then
            client = _clients(serverGuid)
        End If
        ' Only enabled servers have a client, so a disabled server returns Nothing here.
        If client Is Nothing Then Return Nothing

        ' Ensure we're authenticated
        If Not Await client.EnsureAuthenticatedAsync().ConfigureAwait(False) Then Return Nothing

        ' Get frontend token (HMAC-based, valid for this server)
        Dim token = client.GetFrontendToken()

        Return New JObject From {
            {"token", token},
            {"url", state.Server.Url},
            {"serverName", state.Server.Name}
        }
    End Function

    ''' <summary>
    ''' Test connectivity to a federated server
    ''' </summary>
    Public Async Function TestServerAsync(serverGuid As String) As Task(Of JObject)
        ' Try to get or create a client
        Dim client As FederationClient = Nothing
        If _clients.ContainsKey(serverGuid) Then
            client = _clients(serverGuid)
        End If

        ' If no client exists, create one temporarily for testing
        If client Is Nothing Then
            Dim state = _settings.federatedServers.Find(Function(s) s.Server._guid = serverGuid)
            If state Is Nothing Then
                Return Nothing
            End If
            client = New FederationClient(state, _logger)
        End If

        Return Await client.TestConnectionAsync().ConfigureAwait(False)
    End Function

#End Region

#Region "Remote Sources & Devices"

    ''' <summary>
    ''' Get sources from a specific remote server with full JSON structure (for UI)
    ''' </summary>
    Public Async Function GetServerSourcesAsync(serverGuid As String) As Task(Of JObject)
        Dim state = _settings.federatedServers.Find(Function(s) s.Server._guid = serverGuid)
        If state Is Nothing Then
            Return Nothing
        End If

        Dim client As FederationClient = Nothing
        If _clients.ContainsKey(serverGuid) Then
            client = _clients(serverGuid)
        End If
        If client Is Nothing Then
            Return Nothing
        End If

        ' Fetch fresh sources
        Dim sourcesJson = Await client.GetSourcesAsync().ConfigureAwait(False)

        Dim result As New JObject()
        result("serverGuid") = state.Server._guid
        result("serverName") = state.Server.Name
        result("serverUrl") = state.Server.Url
        ' This is read after the fetch, so it reflects that attempt, or the earlier state if
        ' the fetch failed without changing it.
        result("isOnline") = state.IsOnline

        If sourcesJson IsNot Nothing Then
            Try
                Dim sourcesResult = Newtonsoft.Json.Linq.JObject.Parse(sourcesJson)
                ' A missing or non-array devices value becomes an empty array.
                result("devices") = If(TryCast(sourcesResult("devices"), JArray), New JArray())
            Catch ex As Exception
                _logger.Error($"[Federation] Failed to parse sources from {state.Server.Name}: {ex.Message}")
                result("devices") = New JArray()
            End Try
        Else
            result("devices") = New JArray()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Get devices from a specific remote server
    ''' </summary>
    Public Async Function GetServerDevicesAsync(serverGuid As String) As Task(Of JObject)
        Dim sources = Await GetServerSourcesAsync(serverGuid).ConfigureAwait(False)
        If sources Is Nothing Then
            Return Nothing
        End If

        ' Strip to just devices
        Dim devices = TryCast(sources("devices"), JArray)
        If devices IsNot Nothing Then
            Dim deviceList As New JArray()
            ' Only name and ip are kept. Each element must be an object; any other token makes
            ' the cast throw.
            For Each device As JObject In devices
                Dim dev As New JObject()
                dev("name") = device("name")
                dev("ip") = device("ip")
                deviceList.Add(dev)
            Next
            sources("devices") = deviceList
        End If

        Return sources
    End Function

    ''' <summary>
    ''' Get aggregated sources from all servers (local + remote)
    ''' Returns the same JSON format as local /sources endpoint but with isRemote/serverGUID attributes
    ''' </summary>
    Private Async Function GetAggregatedSourcesInternalAsync(localSourcesJson As String) As Task(Of String)
        ' Parse local sources and add isRemote=false
        Try
            ' The input must be a JSON object. If parsing fails, the input string is returned
            ' unchanged.
            Dim localResult = Newtonsoft.Json.Linq.JObject.Parse(localSourcesJson)
            Dim localDevices = TryCast(localResult("devices"), JArray)

            If localDevices Is Nothing Then
                localDevices = New JArray()
            End If

            ' Add isRemote, serverName, and serverGuid to local sources
            For Each device As JObject In localDevices
                device("isRemote") = False
                device("serverName") = "Local"
                device("serverGuid") = ""
                device("serverUrl") = ""
            Next

            ' Fetch remote sources from all enabled servers
            Dim tasks As New List(Of Task(Of Tuple(Of FederatedServerState, String)))

            For Each clientKvp In _clients
                Dim state = _settings.federatedServers.Find(Function(s) s.Server._guid = clientKvp.Key)
                Dim client = clientKvp.Value
                tasks.Add(FetchRemoteSources(state, client))
            Next

            ' The fetches run concurrently, and each is bounded by the shared 5 second
            ' timeout. Results come back in the order the clients were enumerated, so remote
            ' devices are appended after the local ones, server by server. A fetch that fails
            ' gives Nothing, and only that server is left out.
            Dim results = Await Task.WhenAll(tasks).ConfigureAwait(False)

            ' Merge remote sources into local devices
            For Each result In results
                Dim remoteState = result.Item1
                Dim remoteSourcesJson = result.Item2

                If remoteSourcesJson IsNot Nothing Then
                    Try
                        ' A parse failure skips only this server. The others are still merged.
                        Dim remoteResult = Newtonsoft.Json.Linq.JObject.Parse(remoteSourcesJson)
                        Dim remoteDevices = TryCast(remoteResult("devices"), JArray)

                        If remoteDevices IsNot Nothing Then
                            For Each remoteDevice As JObject In remoteDevices
                                ' Add federation metadata
                                remoteDevice("isRemote") = True
                                remoteDevice("serverName") = remoteState.Server.Name
                                remoteDevice("serverGuid") = remoteState.Server._guid
                                remoteDevice("serverUrl") = remoteState.Server.Url

                                ' Add to devices array
                                localDevices.Add(remoteDevice)
                            Next
                        End If
                    Catch ex As Exception
                        _logger.Error($"[Federation] Failed to parse sources from {remoteState.Server.Name}: {ex.Message}")
                    End Try
                End If
            Next

            ' Update local result with merged devices
            localResult("devices") = localDevices

            ' JToken.ToString produces indented JSON.
            Return localResult.ToString()

        Catch ex As Exception
            _logger.Error($"[Federation] GetAggregatedSources error: {ex.Message}")
            Return localSourcesJson
        End Try
    End Function

    ' Helper function to fetch from a specific remote server
    Private Async Function FetchRemoteSources(state As FederatedServerState, client As FederationClient) As Task(Of Tuple(Of FederatedServerState, String))
        Dim sourcesJson = Await client.GetSourcesAsync().ConfigureAwait(False)
        Return Tuple.Create(state, sourcesJson)
    End Function

    ''' <summary>
    ''' Get aggregated custom lists from all servers (local + remote)
    ''' Returns the same JSON format as local /GetCustomLists endpoint but with isRemote attributes
    ''' </summary>
    Private Async Function GetAggregatedCustomListsInternalAsync(localListsJson As String) As Task(Of String)
        ' Parse local lists and add isRemote=false
        Try
            ' The input must be a JSON array. Any non-object element makes the cast below
            ' throw, and the original string is returned.
            Dim localArray = Newtonsoft.Json.Linq.JArray.Parse(localListsJson)

            ' Add isRemote flag to local lists
            For Each lst As JObject In localArray
                lst("isRemote") = False
                lst("serverName") = "Local"
                ' Custom lists carry no serverUrl, unlike sources.
                lst("serverGuid") = ""
            Next

            ' Fetch remote custom lists from all enabled servers
            Dim tasks As New List(Of Task(Of Tuple(Of FederatedServerState, String)))

            For Each clientKvp In _clients
                Dim state = _settings.federatedServers.Find(Function(s) s.Server._guid = clientKvp.Key)
                Dim client = clientKvp.Value
                tasks.Add(FetchRemoteCustomLists(state, client))
            Next

            Dim results = Await Task.WhenAll(tasks).ConfigureAwait(False)

            ' Merge remote lists into local array
            For Each result In results
                Dim remoteState = result.Item1
                Dim remoteListsJson = result.Item2

                If remoteListsJson IsNot Nothing Then
                    Try
                        Dim remoteArray = Newtonsoft.Json.Linq.JArray.Parse(remoteListsJson)

                        For Each remoteList As JObject In remoteArray
                            ' Add federation metadata
                            remoteList("isRemote") = True
                            remoteList("serverName") = remoteState.Server.Name
                            remoteList("serverGuid") = remoteState.Server._guid

                            ' Add to array
                            localArray.Add(remoteList)
                        Next
                    Catch ex As Exception
                        _logger.Error($"[Federation] Failed to parse custom lists from {remoteState.Server.Name}: {ex.Message}")
                    End Try
                End If
            Next

            Return localArray.ToString()

        Catch ex As Exception
            _logger.Error($"[Federation] GetAggregatedCustomLists error: {ex.Message}")
            Return localListsJson
        End Try
    End Function

    ' Helper function to fetch custom lists from a specific remote server
    Private Async Function FetchRemoteCustomLists(state As FederatedServerState, client As FederationClient) As Task(Of Tuple(Of FederatedServerState, String))
        Dim listsJson = Await client.GetCustomListsAsync().ConfigureAwait(False)
        Return Tuple.Create(state, listsJson)
    End Function

#End Region

End Class
