' Talks to one remote federated server over HTTP on behalf of a single FederatedServerState, which
' holds the token, the cached responses, the online flag and the last error message. Each fetch
' first returns its cached text if it is still fresh, then calls EnsureAuthenticatedAsync, which
' runs AuthenticateAsync when the token is missing or close to expiry, then sends a bearer-token
' GET request. Successful calls clear LastError and mark the server online. Exceptions set
' IsOnline to False and are logged. TestConnectionAsync runs these steps in order and reports each
' result.
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports log4net

Public Class FederationClient

    Private ReadOnly _state As FederatedServerState
    Private ReadOnly _httpClient As HttpClient
    Private ReadOnly _logger As ILog

    Public Sub New(state As FederatedServerState, logger As ILog)
        _state = state
        _logger = logger
        Dim handler As New HttpClientHandler()
        ' The callback returns True only when the platform reports no certificate policy errors,
        ' so it keeps default chain and name checking.
        handler.ServerCertificateCustomValidationCallback = Function(message, cert, chain, errors) errors = Net.Security.SslPolicyErrors.None
        _httpClient = New HttpClient(handler)
        ' Every request, including authentication, gives up after ten seconds and surfaces as an
        ' exception in the callers' Catch blocks.
        _httpClient.Timeout = TimeSpan.FromSeconds(10)
    End Sub

    Public Function GetFrontendToken() As String
        ' Returns whatever token the shared state holds, which is empty or Nothing until
        ' AuthenticateAsync has succeeded.
        Return _state.AccessToken
    End Function

    Public Sub Dispose()
        _httpClient.Dispose()
    End Sub

    ''' <summary>
    ''' Authenticate with the target server via /api/token
    ''' </summary>
    Public Async Function AuthenticateAsync() As Task(Of Boolean)
        Try
            ' The server URL is concatenated as is, so a stored trailing slash produces a double
            ' slash in the path.
            Dim url As String = _state.Server.Url & "/api/token"
            Dim formData As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"clientid", _state.Server.ClientId},
                {"secret", _state.Server.Secret}
            })

            Dim response = Await _httpClient.PostAsync(url, formData).ConfigureAwait(False)

            ' A non-success status is reported without an exception and without logging, unlike
            ' the Catch path below.
            If Not response.IsSuccessStatusCode Then
                _state.LastError = $"Auth failed: HTTP {CInt(response.StatusCode)}"
                _state.IsOnline = False
                Return False
            End If

            Dim body As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            Dim json = JObject.Parse(body)

            _state.AccessToken = json("access_token").ToString()
            ' "expiry" is read as a number of seconds from now, so 3600 sets TokenExpiry one hour
            ' after the response is handled, in UTC.
            Dim expirySeconds = CInt(json("expiry").ToString())
            _state.TokenExpiry = DateTime.UtcNow.AddSeconds(expirySeconds)
            _state.IsOnline = True
            _state.LastError = ""

            Return True
        Catch ex As Exception
            _state.LastError = $"Auth error: {ex.Message}"
            _state.IsOnline = False
            _logger.Error($"[Federation] Auth failed for {_state.Server.Name}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensure we have a valid token, re-authenticating if needed
    ''' </summary>
    Public Async Function EnsureAuthenticatedAsync() As Task(Of Boolean)
        ' The token is renewed five minutes early: with TokenExpiry at 12:03 and the time now
        ' 12:00, 12:03 <= 12:05 holds, so it re-authenticates.
        If String.IsNullOrEmpty(_state.AccessToken) OrElse _state.TokenExpiry <= DateTime.UtcNow.AddMinutes(5) Then
            Return Await AuthenticateAsync().ConfigureAwait(False)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fetch remote sources via /getsources (normal listing). Caches for 2 minutes.
    ''' </summary>
    Public Async Function GetSourcesAsync() As Task(Of String)
        ' A cached Nothing never counts as fresh, so a failed fetch is retried on the next call
        ' instead of being cached.
        If _state.CachedSources IsNot Nothing AndAlso _state.SourcesCacheExpiry > DateTime.UtcNow Then
            Return _state.CachedSources
        End If

        Dim authed = Await EnsureAuthenticatedAsync().ConfigureAwait(False)
        ' When authentication fails, AuthenticateAsync has already recorded LastError and
        ' IsOnline, so only Nothing is returned here.
        If Not authed Then Return Nothing

        Try
            Dim url As String = _state.Server.Url & "/getsources"
            Dim request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", _state.AccessToken)

            Dim response = Await _httpClient.SendAsync(request).ConfigureAwait(False)

            ' On a non-success status the cache and IsOnline are left unchanged, so older cached
            ' text stays stored and unused until the next success overwrites it.
            If Not response.IsSuccessStatusCode Then
                _state.LastError = $"GetSources failed: HTTP {CInt(response.StatusCode)}"
                Return Nothing
            End If

            Dim result As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            _state.CachedSources = result
            ' Fetched at 12:00, the text is served from the cache until 12:02, after which the
            ' next call goes to the server again.
            _state.SourcesCacheExpiry = DateTime.UtcNow.AddMinutes(2)
            _state.IsOnline = True
            _state.LastError = ""
            Return result
        Catch ex As Exception
            _state.LastError = $"GetSources error: {ex.Message}"
            _state.IsOnline = False
            _logger.Error($"[Federation] GetSources failed for {_state.Server.Name}: {ex.Message}")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fetch custom lists from the remote server. Caches for 2 minutes.
    ''' </summary>
    Public Async Function GetCustomListsAsync() As Task(Of String)
        ' Kept separately from the sources cache, with its own expiry, so each list type refreshes
        ' on its own two-minute cycle.
        If _state.CachedCustomLists IsNot Nothing AndAlso _state.CustomListsCacheExpiry > DateTime.UtcNow Then
            Return _state.CachedCustomLists
        End If

        Dim authed = Await EnsureAuthenticatedAsync().ConfigureAwait(False)
        If Not authed Then Return Nothing

        Try
            Dim url As String = _state.Server.Url & "/customlists"
            Dim request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", _state.AccessToken)

            Dim response = Await _httpClient.SendAsync(request).ConfigureAwait(False)

            If Not response.IsSuccessStatusCode Then
                _state.LastError = $"GetCustomLists failed: HTTP {CInt(response.StatusCode)}"
                Return Nothing
            End If

            Dim result As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            _state.CachedCustomLists = result
            _state.CustomListsCacheExpiry = DateTime.UtcNow.AddMinutes(2)
            _state.IsOnline = True
            _state.LastError = ""
            Return result
        Catch ex As Exception
            _state.LastError = $"GetCustomLists error: {ex.Message}"
            _state.IsOnline = False
            _logger.Error($"[Federation] GetCustomLists failed for {_state.Server.Name}: {ex.Message}")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Diagnostic: test each step of communication with the remote server.
    ''' Returns a JObject with results for each step.
    ''' </summary>
    Public Async Function TestConnectionAsync() As Task(Of JObject)
        Dim diag As New JObject()
        diag("serverGuid") = _state.Server._guid
        diag("serverName") = _state.Server.Name
        diag("serverUrl") = _state.Server.Url

        ' Authenticate
        Dim authed = Await AuthenticateAsync().ConfigureAwait(False)
        diag("authSuccess") = authed
        ' Calls AuthenticateAsync directly rather than EnsureAuthenticatedAsync, so a new token is
        ' requested even when the current one is still valid.
        If Not authed Then Return diag

        ' Try GetSources, past the cache, so the server itself is asked
        _state.SourcesCacheExpiry = Nothing
        ' SourcesCacheExpiry has just been reset to the default DateTime, the earliest possible
        ' value, so the freshness check in GetSourcesAsync fails and a request is sent.
        Dim sources = Await GetSourcesAsync().ConfigureAwait(False)
        diag("sourcesReachable") = (sources IsNot Nothing)
        If sources IsNot Nothing Then
            Try
                Dim json = JObject.Parse(sources)
                Dim devicesArr = TryCast(json("devices"), JArray)
                ' A body without a "devices" array, or with something else under that key, gives a
                ' count of zero.
                diag("sourceCount") = If(devicesArr IsNot Nothing, devicesArr.Count, 0)
            Catch
                diag("sourceCount") = 0
            End Try
        End If

        diag("isOnline") = _state.IsOnline
        ' Because the preceding calls write to the shared state, these fields reflect the last
        ' step that ran.
        diag("lastError") = If(_state.LastError, "")
        Return diag
    End Function

End Class
