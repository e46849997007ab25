' Stand-in for a remote RemotePlay server that FederationManager federates with (the other server can't be
' had here). Serves only the three routes FederationClient calls, on an HttpListener at 127.0.0.1:
'   POST /oauth/token      client_credentials grant; issues a random Bearer token with an expiry for the
'                          client id and secret in data/peer.json, refuses any other client or secret (401)
'   GET  /sources          data/sources.json, with a live Bearer token only (else 401)
'   GET  /GetCustomLists   data/customlists.json, with a live Bearer token only (else 401)
' Run: mono FederationPeer.exe PORT [DATADIR]   (DATADIR defaults to the data folder beside the exe)
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace FederationPeer
    Public Class Peer
        Private ReadOnly _listener As New HttpListener
        Private ReadOnly _dataDir As String
        Private ReadOnly _config As JObject
        Private ReadOnly _tokens As New ConcurrentDictionary(Of String, DateTime)

        Public Shared Sub Main(args As String())
            Dim dataDir = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            Start(CInt(args(0)), dataDir)
            Console.WriteLine("FederationPeer listening on http://127.0.0.1:" & args(0) & "/")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub

        Public Shared Function Start(port As Integer, dataDir As String) As Peer
            Dim p As New Peer(port, dataDir)
            Dim t As New Threading.Thread(AddressOf p.Serve) With {.IsBackground = True}
            t.Start()
            Return p
        End Function

        Private Sub New(port As Integer, dataDir As String)
            _dataDir = dataDir
            _config = JObject.Parse(File.ReadAllText(Path.Combine(dataDir, "peer.json")))
            _listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            _listener.Start()
        End Sub

        Public Sub [Stop]()
            _listener.Close()
        End Sub

        Private Sub Serve()
            While _listener.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = _listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                Handle(ctx)
            End While
        End Sub

        Private Sub Handle(ctx As HttpListenerContext)
            Dim req = ctx.Request
            Dim route = req.HttpMethod & " " & req.Url.AbsolutePath
            Select Case route
                Case "POST /oauth/token"
                    Dim form = Web.HttpUtility.ParseQueryString(New StreamReader(req.InputStream).ReadToEnd())
                    If Not CStr(_config("clientId")).Equals(form("client_id")) OrElse
                       Not CStr(_config("clientSecret")).Equals(form("client_secret")) Then
                        Reply(ctx, 401, "{""error"":""invalid_client""}")
                    Else
                        Dim token = Guid.NewGuid.ToString("N")
                        Dim lifetime = CInt(_config("tokenLifetime"))
                        _tokens(token) = DateTime.UtcNow.AddSeconds(lifetime)
                        Reply(ctx, 200, New JObject From {{"access_token", token}, {"token_type", "Bearer"}, {"expires_in", lifetime}}.ToString())
                    End If
                Case "GET /sources", "GET /GetCustomLists"
                    If Not Authorized(req.Headers("Authorization")) Then
                        Reply(ctx, 401, "{""error"":""invalid_token""}")
                    Else
                        Dim file = If(route = "GET /sources", "sources.json", "customlists.json")
                        Reply(ctx, 200, IO.File.ReadAllText(Path.Combine(_dataDir, file)))
                    End If
                Case Else
                    Reply(ctx, 404, "{""error"":""not_found""}")
            End Select
        End Sub

        Private Function Authorized(header As String) As Boolean
            If header Is Nothing OrElse Not header.StartsWith("Bearer ") Then Return False
            Dim expiry As DateTime
            Return _tokens.TryGetValue(header.Substring(7).Trim(), expiry) AndAlso expiry > DateTime.UtcNow
        End Function

        Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, json As String)
            Dim bytes = Encoding.UTF8.GetBytes(json)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End Sub
    End Class
End Namespace
