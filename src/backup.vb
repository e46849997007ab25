Option Compare Text

Imports System.Xml

''' <summary>
''' Backs up the configuration of every known terminal, on a schedule or on demand. A one-second
''' timer compares the clock with nextruntime. Each run creates a time-stamped folder in di, starts
''' one thread per terminal, and each DeviceTcp version reply starts an HTTP thread whose deviceHttp
''' writes the file into di. HttpBegin reads di only when it runs, so it writes into whichever
''' folder the latest createNewDirectory set.
''' </summary>
<Serializable()> Public Class deviceBackup
    Public enabled As Boolean = False
    Public freq As backupFreq = backupFreq.monthly
    Public updatetimer As Timers.Timer
    Public nextruntime As DateTime
    Public db As LiteDB.LiteDatabase
    ''' <summary>
    ''' Not serialized, so after deserialization advd is Nothing, and deviceCount and the timer
    ''' handler fail until it is set again.
    ''' </summary>
    <NonSerialized()> Public advd As LivewireAdvertismentClient
    ''' <summary>
    ''' Every thread started by runDeviceBackup and UpdateVER is added here, and this class never
    ''' removes entries, so the list grows with each run.
    ''' </summary>
    <NonSerialized()> Public threads As New List(Of Threading.Thread)
    ''' <summary>
    ''' Set by createNewDirectory and read later by HttpBegin as the output folder, so it must be
    ''' set before any backup thread reaches HttpBegin.
    ''' </summary>
    Dim di As IO.DirectoryInfo
    ''' <summary>
    ''' Month has no padding and day is padded, so month 3, day 5 gives "3-05". One folder name per
    ''' minute.
    ''' </summary>
    Public timeformat As String = "yyyy-M-dd_HH-mm"

    ''' <summary>
    ''' Counts whatever advd currently holds.
    ''' </summary>
    Public ReadOnly Property deviceCount As Integer
        Get
            Return advd.Terminals.Count
        End Get
    End Property

    Public Sub UpdateRunTime(dt As DateTime)
        nextruntime = dt
    End Sub

    ''' <summary>
    ''' freq must be assigned before getNextRunTime, which reads it. The Integer is converted
    ''' implicitly to backupFreq.
    ''' </summary>
    Sub New(enabled As Boolean, advd As LivewireAdvertismentClient, freq As Integer, db As LiteDB.LiteDatabase)
        Me.advd = advd

        Me.freq = freq
        Me.db = db
        nextruntime = Me.getNextRunTime

        Me.enabled = enabled
        updatetimer = New Timers.Timer()
        ' Runs on a timer thread each second. If enabled is False when the time passes,
        ' nextruntime stays in the past, so the backup fires on the first tick after enabled
        ' becomes True.
        AddHandler updatetimer.Elapsed, Sub()
                                            If deviceBackup.TrimMilliseconds(DateTime.Now) >= deviceBackup.TrimMilliseconds(Me.nextruntime) Then
                                                If Me.enabled Then
                                                    logger.Info("[DeviceBackup] - Device Backup Running")
                                                    ' The timer is stopped while the run is set up, so
                                                    ' an overlapping tick cannot start a second run
                                                    ' before nextruntime moves forward.
                                                    Me.updatetimer.Stop()
                                                    Me.createNewDirectory()
                                                    Dim t As Threading.Thread = New Threading.Thread(AddressOf Me.runDeviceBackup)
                                                    t.Start(advd.Terminals)
                                                    ' Measured from the moment of this run, not from the
                                                    ' previous target, so any delay in reaching this
                                                    ' line carries into every later run.
                                                    Me.nextruntime = Me.getNextRunTime
                                                    Me.updatetimer.Start()
                                                End If
                                            End If
                                        End Sub
        ' The licence is checked once, here. Without it the timer never starts and scheduled
        ' backups never fire.
        If EPLicence.DeviceMgmt Then
            updatetimer.Interval = 1000
            updatetimer.Enabled = True
            updatetimer.Start()
        Else
            updatetimer.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Drops every sub-second tick and keeps Kind, so 12:00:05.730 becomes 12:00:05.000 and the
    ''' second-level comparison in the timer handler matches.
    ''' </summary>
    Public Shared Function TrimMilliseconds(ByVal dt As DateTime) As DateTime
        Return New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second, 0, dt.Kind)
    End Function

    ''' <summary>
    ''' Two runs in the same minute share one folder because of the Exists check. On failure a
    ''' message box is shown, but di still holds the path.
    ''' </summary>
    Public Sub createNewDirectory()
        di = New IO.DirectoryInfo(My.Application.Info.DirectoryPath & "\deviceBackups\" & DateTime.Now.ToString(timeformat))
        Try
            If Not di.Exists Then
                logger.Info($"[DeviceBackup] - Create new backup directory - {di.FullName}")
                di.Create()
            End If
        Catch e As Exception
            MsgBox(String.Format("The process failed: {0}", e.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' With an ip, only the terminal whose IpAddress text matches is backed up. An empty or unknown
    ''' ip backs up all terminals.
    ''' </summary>
    Public Sub runManualUpdate(Optional ip As String = "")
        If EPLicence.DeviceMgmt Then
            Me.createNewDirectory()
            Dim t As Threading.Thread = New Threading.Thread(AddressOf Me.runDeviceBackup)
            Dim terminals As SortedList(Of Integer, LivewireTerminal)
            If ip = "" Then
                terminals = Me.advd.Terminals
            Else
                ' With no match, FirstOrDefault returns a default pair whose Value is Nothing,
                ' which leads to the all-terminals fallback.
                Dim terminal As LivewireTerminal = advd.Terminals.ToList.FirstOrDefault(Function(entry) entry.Value.IpAddress.ToString = ip).Value
                If terminal Is Nothing Then
                    terminals = Me.advd.Terminals
                Else
                    terminals = New SortedList(Of Integer, LivewireTerminal)
                    ' The single terminal is given key 0 only because runDeviceBackup reads just
                    ' the Values.
                    terminals(0) = terminal
                End If
            End If
            t.Start(terminals)
        Else
            logger.Error("[RemotePlay] - No Licence for Device Management")
            Return
        End If

    End Sub

    ''' <summary>
    ''' Returns as soon as every per-terminal thread has started. It never waits for them, so the
    ''' backup completes in the background.
    ''' </summary>
    Public Sub runDeviceBackup(ByVal terminals As SortedList(Of Integer, LivewireTerminal))
        If EPLicence.DeviceMgmt Then
            For Each terminal In terminals.Values
                ' mode keeps its default 0, which ClientBegin passes to connect.
                Dim clientObject = New ClientServerObject(terminal.IpAddress.ToString) With {.hwid = terminal.HardwareId}
                Dim t As Threading.Thread = New Threading.Thread(AddressOf Me.ClientBegin)
                threads.Add(t)
                t.Start(clientObject)
            Next
        Else
            logger.Error("[RemotePlay] - No Licence for Device Management")
        End If

    End Sub

    Public Sub ClientBegin(ByVal client As ClientServerObject)
        Dim tcp_client As New DeviceTcp(client.ip, client.hwid)
        ' The handler is attached before connect, so a HwidUpdate raised during connect still
        ' reaches UpdateVER with the version, hwid and ip.
        AddHandler tcp_client.HwidUpdate, AddressOf Me.UpdateVER
        tcp_client.connect(client.mode)

    End Sub

    ''' <summary>
    ''' Each reported version starts its own HTTP thread. dns is left Nothing and is passed on as
    ''' such.
    ''' </summary>
    Private Sub UpdateVER(ver As String, hwid As String, ip As String)
        Dim serverobject = New httpServerObject(ip) With {.ver = ver, .hwid = hwid}
        Dim t As Threading.Thread = New Threading.Thread(AddressOf Me.HttpBegin)
        threads.Add(t)
        t.Start(serverobject)
    End Sub

    Public Sub HttpBegin(ByVal client As httpServerObject)
        ' Loads every record in the "devicebackup" collection and takes the first whose DeviceIP
        ' equals the client ip exactly.
        Dim cred As RPDeviceCred = db.GetCollection(Of RPDeviceCred)("devicebackup").Find(LiteDB.Query.All(-1), 0, Integer.MaxValue).OrderBy(Function(c) c.DeviceIP).ToList.Find(Function(s) s.DeviceIP = client.ip)
        Dim device As deviceHttp
        If cred IsNot Nothing Then
            ' The stored password is passed through PasswordHash.Decode before use.
            device = New deviceHttp(client.ip, client.ver, client.dns, di.FullName, client.hwid, cred.User, PasswordHash.Decode(cred.Password))
        Else

            ' Devices with no stored record use the default user name and password from the
            ' settings. The deviceHttp constructor does all the work, and the object is not kept.
            device = New deviceHttp(client.ip, client.ver, client.dns, di.FullName, client.hwid, RpServer.settings.defaultusername, RpServer.settings.defaultpassword)
        End If
    End Sub

    ''' <summary>
    ''' Always measured from now. Any freq value not listed falls back to one month. AddMonths
    ''' clamps to the month end, so the 31st followed by a 30-day month gives the 30th.
    ''' </summary>
    Public Function getNextRunTime() As DateTime
        If freq = backupFreq.daily Then Return DateTime.Now.Add(New TimeSpan(24, 0, 0))
        If freq = backupFreq.hourly Then Return DateTime.Now.Add(New TimeSpan(1, 0, 0))
        If freq = backupFreq.weekly Then Return DateTime.Now.AddDays(7)
        If freq = backupFreq.monthly Then Return DateTime.Now.AddMonths(1)
        If freq = backupFreq.yearly Then Return DateTime.Now.AddYears(1)
        If freq = backupFreq.minute Then Return DateTime.Now.AddMinutes(1)
        Return DateTime.Now.AddMonths(1)
    End Function

End Class

''' <summary>
''' Thread argument for ClientBegin, carrying the ip, hwid and connect mode.
''' </summary>
Public Class ClientServerObject
    Public ip As String
    Public mode As Integer = 0
    Public hwid As String
    Sub New(ip As String)
        Me.ip = ip
    End Sub
End Class

''' <summary>
''' Thread argument for HttpBegin, filled by UpdateVER.
''' </summary>
Public Class httpServerObject
    Public ip As String
    Public ver As String
    Public hwid As String
    Public dns As String
    Public user As String = ""
    Public password As String = ""
    Sub New(ip As String)
        Me.ip = ip
    End Sub

End Class

''' <summary>
''' Does all its work in the constructor. It reads DEVN from the version text, tries each URL from
''' backupurls.xml in order and writes the first response that is not "False" as XML. "lwwd"
''' devices, and devices where every URL fails, go through TcpLW instead.
''' </summary>
Public Class deviceHttp
    Dim node As String = "/cgi-bin/cgi_amcconf"
    Dim vx As String = "/AMCConfig"
    Dim mylogin As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("user:"))
    Dim engine As String = "/cgi-prg/tst_amc_config.cgi"
    Dim ip As String = ""
    Public user As String = "user"
    Public password As String = RpServer.settings.defaultpassword
    Dim ver As String = ""
    Dim dns As String
    Dim devn As String = ""
    Dim hwid As String
    Public Shared Event FileUpdate(file As String, hwid As String)
    Public Shared Event RaiseLogEntry(msg As String)

    Private strFile As String
    Public url As List(Of String) = New List(Of String)

    Public Sub New(ip As String, ver As String, dns As String, directory As String, hwid As String, Optional user As String = "user", Optional password As String = "")

        Me.ip = ip
        Me.user = user
        Me.dns = dns
        Me.user = user
        Me.password = password

        ' get_lwrpquotes returns the value with its quotes, and they are removed here. A DEVN of
        ' "lwwd" in quotes becomes lwwd.
        devn = get_lwrpquotes(ver, "DEVN").Replace("""", "")
        Me.hwid = hwid
        Dim response As String = Nothing

        url = loadURLS()
        If Not devn = "lwwd" Then
            For u = 0 To url.Count - 1
                response = runrequest(url(u))
                If Not response = "False" Then
                    writeXML(directory, response)
                    Exit For
                End If
            Next
        Else

            Dim x As New TcpLW(ip, directory, devn, dns, hwid)
            ' TcpLW.FileUpdate is Shared, so this handler also hears other devices' files.
            ' FileUpdate_ filters them by hwid.
            AddHandler TcpLW.FileUpdate, AddressOf FileUpdate_
            ' A placeholder that keeps the failure check below from starting a second TcpLW.
            response = "IPDriver"
        End If

        ' response is Nothing when backupurls.xml lists no URLs, and "False" when every request
        ' failed.
        If (response Is Nothing) Or response = "False" Then
            logger.Info("[DeviceBackup] - " & Me.ip & " - All URL Requests Failed - Running LWCP  ")
            Dim x As New TcpLW(ip, directory, devn, dns, hwid)
            AddHandler TcpLW.FileUpdate, AddressOf FileUpdate_
        End If
    End Sub

    ''' <summary>
    ''' Returns the text of each /urls/url element in document order. Load throws on a missing or
    ''' malformed file, and nothing here catches that.
    ''' </summary>
    Public Function loadURLS() As List(Of String)
        Dim urllist As List(Of String) = New List(Of String)
        Dim xdoc As New XmlDocument()
        logger.Info("[DeviceBackup] - Loading Backup Urls from backurls.xml")
        xdoc.Load(My.Application.Info.DirectoryPath & "\backupurls.xml")
        Dim nodes = xdoc.SelectNodes("/urls/url")
        If nodes IsNot Nothing Then
            For n = 0 To nodes.Count - 1
                urllist.Add(nodes(n).InnerText)
            Next
        End If
        Return urllist

    End Function

    Public Sub FileUpdate_(file As String, hwid As String)
        ' TcpLW.FileUpdate is Shared: only this device's file is passed on, once.
        If hwid <> Me.hwid Then Return
        RemoveHandler TcpLW.FileUpdate, AddressOf FileUpdate_
        RaiseEvent FileUpdate(file, hwid)
    End Sub


    ''' <summary>
    ''' IndexOf is zero-based while GetChar and Mid are one-based. Only the first occurrence of the
    ''' tag is used, and a tag at position 0 gives "". Tracing X DEVN:"lwwd": startpos=2, GetChar(7)
    ''' is ":", the scan from position 9 stops at the closing quote with length 4, and Mid(8, 6)
    ''' returns "lwwd" including the quotes.
    ''' </summary>
    Public Shared Function get_lwrpquotes(ByVal msg As String, ByVal tag As String) As String
        Dim startpos As Integer
        Dim tagreturned As String
        Dim taglength As Integer = tag.Length
        startpos = msg.IndexOf(tag)
        If startpos > 0 Then
            If GetChar(msg, startpos + taglength + 1) = ":" Or GetChar(msg, startpos + taglength + 1) = "=" Then
                Dim valueStart As Integer = startpos + taglength + 3
                Dim valueLength As Integer = 0
                ' The length check stops the scan at the end of msg when no closing quote or line
                ' break follows. Without it, GetChar would throw.
                Do While (valueLength + valueStart <= msg.Length) AndAlso (GetChar(msg, valueStart + valueLength) <> """"c) AndAlso (GetChar(msg, valueStart + valueLength) <> vbLf) AndAlso (GetChar(msg, valueStart + valueLength) <> vbCr)
                    valueLength += 1
                Loop
                tagreturned = Mid(msg, startpos + taglength + 2, valueLength + 2)
            Else
                tagreturned = ""
            End If
        Else
            tagreturned = ""
        End If
        Return tagreturned
    End Function

    ''' <summary>
    ''' Parsing the response as XML first means a non-XML body throws. It is logged, and no file is
    ''' written and no FileUpdate is raised.
    ''' </summary>
    Public Sub writeXML(Directory As String, sResult As String)
        RaiseEvent RaiseLogEntry(ip & " - Writing XML - " & devn & " " & ip & " " & ver)
        Try

            Dim xmlDocument As New XmlDocument()
            xmlDocument.LoadXml(sResult)
            Dim settings As New XmlWriterSettings With {
                .Indent = True
            }
            Dim dt As DateTime = DateTime.Now
            Dim format As String = "yyyy-M-dd_HH-mm"
            ' Gives timestamp, then [devn], then ip, then .xml. Only this name is sanitised, not
            ' Directory.
            Dim fileName As String = ToFileNamePart(dt.ToString(format) + " [" + devn + "] " + ip + ".xml")
            Dim writer As XmlWriter = XmlWriter.Create(Directory + "\" + fileName, settings)

            xmlDocument.Save(writer)
            writer.Close()
            ' Only the file name is passed, not the folder path.
            RaiseEvent FileUpdate(fileName, hwid)

            xmlDocument = Nothing
        Catch e As Exception
            logger.Error(ip & " - Failed to Write XML " & e.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with "_", so "a/b" becomes "a_b". The
    ''' length is kept.
    ''' </summary>
    Private Shared Function ToFileNamePart(name As String) As String
        Dim invalid As Char() = IO.Path.GetInvalidFileNameChars()
        Dim sb As New Text.StringBuilder(name.Length)
        For Each c As Char In name
            If Array.IndexOf(invalid, c) >= 0 Then
                sb.Append("_"c)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the response body, or the String "False" on any failure. Return False converts the
    ''' Boolean to that text, which is what the deviceHttp constructor tests for.
    ''' </summary>
    Public Function runrequest(ByVal url As String) As String
        RaiseEvent RaiseLogEntry(ip & " - Running URL Request  " & url)
        Try
            Dim wRequest As System.Net.WebRequest
            ' With a password set, the user and password are also placed in the URL. The Basic
            ' header below is sent in both cases.
            If Not password = "" Then
                wRequest = System.Net.WebRequest.Create(("http://" & Me.user + ":" + Me.password + "@" + Me.ip + url))
            Else
                wRequest = System.Net.WebRequest.Create(("http://" & Me.ip + url))
            End If

            If wRequest IsNot Nothing Then
                wRequest.Method = "GET"
                ' Each URL waits at most 12 seconds, so a device where every URL times out takes
                ' the URL count times 12 seconds before the TcpLW fallback.
                wRequest.Timeout = 12000
                wRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Me.user & ":" & Me.password)))
                Using dataStream As IO.Stream = wRequest.GetResponse.GetResponseStream
                    Using reader As IO.StreamReader = New IO.StreamReader(dataStream)
                        Return reader.ReadToEnd()
                    End Using
                End Using

            End If
        Catch wex As Net.WebException
            logger.Error(Me.ip & " - URL Failed:  " & url)
            Return False
        Catch ex As Exception
            logger.Error(Me.ip & " - Failed:  " & engine.ToString)
            Return False
        End Try
        Return False
    End Function

End Class
