' Stands in for an Axia Livewire device (a node): its LWRP control port (TCP 93: LOGIN, VER, SET, SRC,
' DST, CFG GPO, IP) and its web server (HTTP 80), which serves the configuration as XML of lwrpCommand
' lines at /cgi-bin/cgi_amcconf and applies XML posted there. Both change and show one configuration.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class AxiaDevice
    Public ReadOnly Address As String
    Public ReadOnly User As String = "user"
    Public ReadOnly Password As String
    ' Settings by kind ("SET", "SRC", "DST", "CFG GPO"), then channel number ("" for SET), then attribute.
    Public ReadOnly Config As New Dictionary(Of String, SortedDictionary(Of String, Dictionary(Of String, String)))
    Private ReadOnly tcp As TcpListener
    Private ReadOnly http As New HttpListener

    Public Sub New(address As String, Optional password As String = "")
        Me.Address = address
        Me.Password = password
        For Each k In {"SET", "SRC", "DST", "CFG GPO"}
            Config(k) = New SortedDictionary(Of String, Dictionary(Of String, String))
        Next
        Execute("SET NAME:""StandIn"" SYSV:""2.9.1""")
        Execute("SRC 1 PSNM:""Source 1"" RTPE:1 RTPA:""239.192.0.1""")
        Execute("DST 1 NAME:""Dest 1"" ADDR:""239.192.0.1""")
        Execute("CFG GPO 1 FUNC:""ON-AIR""")
        tcp = New TcpListener(IPAddress.Parse(address), 93)
        http.Prefixes.Add($"http://{address}:80/")
    End Sub

    Public Sub Start()
        tcp.Start()
        http.Start()
        Dim t1 As New Threading.Thread(AddressOf AcceptLwrp) With {.IsBackground = True}
        t1.Start()
        Dim t2 As New Threading.Thread(AddressOf ServeHttp) With {.IsBackground = True}
        t2.Start()
    End Sub

    Public Sub [Stop]()
        tcp.Stop()
        http.Close()
    End Sub

    ''' <summary>Runs one LWRP command and returns its reply lines.</summary>
    Public Function Execute(line As String) As String
        SyncLock Config
            Dim m = Regex.Match(line.Trim, "^(VER|IP|LOGIN|SET|SRC|DST|CFG GPO)\b\s*(\d*)\s*(.*)$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return "ERROR 1000 bad command" & vbCrLf
            Dim cmd = m.Groups(1).Value.ToUpper
            Select Case cmd
                ' LOGIN accepts any password, or none, and changes nothing. SET, SRC, DST and CFG
                ' GPO change the configuration without it, whereas a real node only accepts such
                ' writes after a LOGIN with its password.
                Case "LOGIN" : Return ""
                ' NSRC, NDST, NGPI and NGPO stay fixed at 1 however many channels SRC, DST or CFG
                ' GPO commands have added, unlike a node, which reports its own channel counts.
                Case "VER" : Return $"VER LWRP:1.4.4 DEVN:""xNode"" SYSV:""{Config("SET")("")("SYSV").Trim(""""c)}"" NSRC:1 NDST:1 NGPI:1 NGPO:1" & vbCrLf
                Case "IP" : Return $"IP address:""{Address}"" netmask:""255.0.0.0"" gateway:""0.0.0.0"" hostname:{Config("SET")("")("NAME")}" & vbCrLf
            End Select
            Dim table = Config(cmd)
            Dim channel = If(cmd = "SET", "", m.Groups(2).Value)
            Dim attrs = Regex.Matches(m.Groups(3).Value, "(\w+):(""[^""]*""|\S+)")
            If attrs.Count > 0 Then
                If Not table.ContainsKey(channel) Then table(channel) = New Dictionary(Of String, String)
                For Each a As Match In attrs
                    table(channel)(a.Groups(1).Value) = a.Groups(2).Value
                Next
            End If
            Dim reply As New StringBuilder
            For Each kv In table
                If channel = "" OrElse kv.Key = channel Then
                    reply.Append(cmd & If(kv.Key = "", "", " " & kv.Key) & " " & String.Join(" ", kv.Value.Select(Function(a) a.Key & ":" & a.Value)) & vbCrLf)
                End If
            Next
            Return reply.ToString
        End SyncLock
    End Function

    Private Sub AcceptLwrp()
        Try
            While True
                Dim client = tcp.AcceptTcpClient()
                Dim t As New Threading.Thread(Sub() ServeLwrp(client)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub ServeLwrp(client As TcpClient)
        Try
            Dim stream = client.GetStream
            Using reader As New IO.StreamReader(stream, Encoding.ASCII), writer As New IO.StreamWriter(stream, Encoding.ASCII)
                Dim line = reader.ReadLine()
                While line IsNot Nothing
                    If line.Trim <> "" Then
                        Dim reply = Execute(line)
                        Try
                            ' A client that has hung up still has its commands run.
                            writer.Write(reply)
                            writer.Flush()
                        Catch ex As IO.IOException
                        End Try
                    End If
                    line = reader.ReadLine()
                End While
            End Using
        Catch ex As IO.IOException
        End Try
        client.Close()
    End Sub

    ''' <summary>The configuration as the XML file a backup holds: one lwrpCommand element per line.</summary>
    Public Function ConfigXml() As String
        Dim doc As New XmlDocument
        Dim root = doc.AppendChild(doc.CreateElement("configuration"))
        For Each part In {("global", "SET"), ("audioSources", "SRC"), ("audioDestinations", "DST"), ("cfgGpo", "CFG GPO")}
            Dim section = root.AppendChild(doc.CreateElement(part.Item1))
            For Each line In Execute(part.Item2).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                section.AppendChild(doc.CreateElement("lwrpCommand")).InnerText = line
            Next
        Next
        Return doc.OuterXml
    End Function

    Private Sub ServeHttp()
        While http.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = http.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim res = ctx.Response
            Dim body = ""
            Dim auth = ctx.Request.Headers("Authorization")
            If auth <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(User & ":" & Password)) Then
                res.StatusCode = 401
            ElseIf ctx.Request.Url.AbsolutePath.TrimStart("/"c) <> "cgi-bin/cgi_amcconf" Then
                res.StatusCode = 404
            ElseIf ctx.Request.HttpMethod = "POST" Then
                Try
                    Dim doc As New XmlDocument
                    doc.Load(ctx.Request.InputStream)
                    For Each n As XmlNode In doc.SelectNodes("//lwrpCommand")
                        Execute(n.InnerText)
                    Next
                    res.StatusCode = 204
                Catch ex As XmlException
                    res.StatusCode = 400
                End Try
            Else
                body = ConfigXml()
                res.ContentType = "text/xml"
            End If
            Dim bytes = Encoding.UTF8.GetBytes(body)
            res.ContentLength64 = bytes.Length
            res.OutputStream.Write(bytes, 0, bytes.Length)
            res.Close()
        End While
    End Sub
End Class
