Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Xunit

' Device management is licence-gated and the licence stand-in refuses, so these tests call the work
' behind the checks directly, against the device stand-in (stubs/AxiaDevice) on 127.0.0.1.
Public Class DeviceManagementTests
    Implements IDisposable

    ''' <summary>
    ''' A new test-class instance is created for each test, so each test gets its own device on
    ''' loopback with password "pw". The device is started in the constructor and stopped in
    ''' Dispose.
    ''' </summary>
    Private ReadOnly device As New AxiaDevice("127.0.0.1", "pw")
    ''' <summary>
    ''' The database lives in a MemoryStream, so nothing carries over between tests. It is handed to
    ''' RpServer.settings, so server code reading settings.db sees the rows these tests insert into
    ''' "devicebackup", "users" and "deviceSchedule".
    ''' </summary>
    Private ReadOnly db As New LiteDB.LiteDatabase(New MemoryStream)
    ''' <summary>
    ''' These are the python processes started by StartServer. Dispose kills them so their fixed
    ''' ports are free for the next test.
    ''' </summary>
    Private ReadOnly servers As New List(Of Process)

    ''' <summary>
    ''' Server code reads the shared RpServer fields, so they are set again before every test and no
    ''' state is left from the previous one.
    ''' </summary>
    Public Sub New()
        RpServer.logger = log4net.LogManager.GetLogger("tests")
        RpServer.settings = New RemoteServerSettings With {.db = db}
        RpServer.EPLicence = New Licence()
        Dim backups = Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups")
        ' The backup directory is emptied first. This lets the Single lookups and the newest-file
        ' pick below see only files written by this test.
        If Directory.Exists(backups) Then Directory.Delete(backups, True)
        device.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        device.Stop()
        For Each p In servers
            p.Kill()
        Next
    End Sub

    ''' <summary>Starts a Debian python3 server module on a loopback port and waits until it listens.</summary>
    Private Sub StartServer(args As String, port As Integer)
        ' The interpreter is started directly from a fixed path, with no shell. Its output and
        ' errors are redirected away from the test console.
        servers.Add(Process.Start(New ProcessStartInfo("/usr/bin/python3", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}))
        ' The check polls for up to 10 seconds with a TCP connect that is closed at once. A
        ' refused connect throws SocketException and counts as not ready yet. If the port never
        ' listens, the assertion fails.
        Assert.True(SpinWait.SpinUntil(Function()
                                           Try
                                               Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                                                   Return True
                                               End Using
                                           Catch ex As Net.Sockets.SocketException
                                               Return False
                                           End Try
                                       End Function, 10000))
    End Sub

    <Fact>
    Public Sub PcDriverBackupLandsInDeviceBackupsAndSendConfigRestoresIt()
        Dim saved As New ManualResetEventSlim, failed = False
        ' The backup is never started by a separate call, so its work begins from the constructor.
        ' The test only has to wait for one of the two events.
        Dim backup As New TcpLWBackupConfig("127.0.0.1", Helpers.createNewDirectory(), "PC Windows Driver", "Studio")
        AddHandler backup.SuccessfulBackup, Sub() saved.Set()
        AddHandler backup.Failed, Sub() failed = True
        ' SuccessfulBackup sets the event. Failed only raises the flag, so a failure shows up as a
        ' 10-second timeout followed by the check on the flag.
        Assert.True(saved.Wait(10000))
        Assert.False(failed)

        ' Where /downloadfile and /previewfile look, listed by SearchFiles for the device.
        Dim files = Helpers.SearchFiles(Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups"), "[PC Windows Driver] 127.0.0.1")
        ' Several files can match the device name and IP, so the one modified most recently is
        ' taken as this run's backup.
        Dim file = files.OrderBy(Function(f) f.DateModified).Last
        Assert.EndsWith("[PC Windows Driver] 127.0.0.1.xml", file.Name)
        Dim xml = IO.File.ReadAllText(file.FullPath)
        ' Each expected line is one of the device's own SET, SRC, DST and GPO replies, kept
        ' verbatim in the XML.
        Assert.Contains("SET NAME:""StandIn""", xml)
        Assert.Contains("SRC 1 PSNM:""Source 1""", xml)
        Assert.Contains("DST 1 NAME:""Dest 1""", xml)
        Assert.Contains("CFG GPO 1 FUNC:""ON-AIR""", xml)

        ' Two values are changed on the device so the restore can be seen bringing them back.
        device.Execute("SRC 1 PSNM:""Changed""")
        device.Execute("CFG GPO 1 FUNC:""OFF""")
        Dim status = TaskStatus.Waiting
        Dim restore As New TcpLWSendConfig("127.0.0.1", xml, status)
        ' Completion alone is not enough: the wait also requires the GPO function to read ON-AIR
        ' again. Only then is the source name checked.
        Assert.True(SpinWait.SpinUntil(Function() restore.Status = TaskStatus.Completed AndAlso device.Execute("CFG GPO 1").Contains("ON-AIR"), 10000))
        Assert.Contains("PSNM:""Source 1""", device.Execute("SRC 1"))
    End Sub

    <Fact>
    Public Sub DeviceBackupFetchesConfigOverHttpWithStoredCredentials()
        ' Only a hash of the password is stored. The backup finds the credentials by DeviceIP in
        ' the same collection.
        db.GetCollection(Of RPDeviceCred)("devicebackup").Insert(New RPDeviceCred With {.DeviceIP = "127.0.0.1", .User = "user", .Password = PasswordHash.Encode("pw")})
        Dim written As String = Nothing
        ' FileUpdate is a shared event. The handler keeps the reported file name and ignores the
        ' hardware id.
        Dim onFile As deviceHttp.FileUpdateEventHandler = Sub(f, hwid) written = f
        AddHandler deviceHttp.FileUpdate, onFile
        Try
            Dim backup As New deviceBackup(False, Nothing, 3, db)
            backup.createNewDirectory()
            backup.ClientBegin(New ClientServerObject("127.0.0.1"))
            Assert.True(SpinWait.SpinUntil(Function() written IsNot Nothing, 10000))
        Finally
            ' The handler is removed in Finally because the event is shared. A handler left
            ' attached would also catch files from later tests.
            RemoveHandler deviceHttp.FileUpdate, onFile
        End Try
        ' Single holds because the directory was emptied in the constructor. It finds the file
        ' named by the event.
        Dim file = Helpers.SearchFiles(Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups"), written).Single
        Assert.EndsWith("[xNode] 127.0.0.1.xml", written)
        Assert.Contains("DST 1 NAME:""Dest 1""", IO.File.ReadAllText(file.FullPath))
    End Sub

    <Fact>
    Public Sub LwrpBackupOfAnIpDriverKeepsEveryLineAndIsReportedOnce()
        ' A source list longer than one receive, so some reply line arrives in two parts.
        For i = 2 To 300
            ' With 300 sources, the SRC reply is longer than one read from the socket.
            device.Execute($"SRC {i} PSNM:""Source {i}"" RTPE:1")
        Next
        Dim written As New Concurrent.ConcurrentQueue(Of String)
        ' The event can fire on another thread, so the names go into a concurrent queue.
        Dim onFile As deviceHttp.FileUpdateEventHandler = Sub(f, hwid) written.Enqueue(f)
        AddHandler deviceHttp.FileUpdate, onFile
        Try
            For i = 1 To 2
                ' The DEVN value runs to the end of the version text.
                Dim backup As New deviceHttp("127.0.0.1", "VER LWRP:1.4.4 DEVN:""lwwd", Nothing, Helpers.createNewDirectory(), "hw" & i)
                ' Waiting for the i-th report before the next loop makes the second backup start
                ' only after the first was reported.
                Assert.True(SpinWait.SpinUntil(Function() written.Count >= i, 10000))
            Next
            ' The short pause gives any duplicate report time to arrive. The count of 2 then shows
            ' each backup was reported exactly once.
            Thread.Sleep(300)
        Finally
            RemoveHandler deviceHttp.FileUpdate, onFile
        End Try
        Assert.Equal(2, written.Count)
        Dim xml = IO.File.ReadAllText(Helpers.SearchFiles(Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups"), written.Last).Single.FullPath)
        ' Every non-empty line of the device's SRC reply, in order, must match one element under
        ' audioSources. So no line was lost or split at a read boundary.
        Assert.Equal(device.Execute("SRC").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries), XDocument.Parse(xml).Descendants("audioSources").Elements.Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub ScheduledBackupRunsWhenItsSecondWasMissed()
        Using advd As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, Net.IPAddress.Loopback, New List(Of CCUtilities.TCP_Client))
            ' A run time two seconds in the past stands for a scheduled second that went by
            ' unhandled.
            Dim backup As New deviceBackup(True, advd, 3, db) With {.nextruntime = Date.Now.AddSeconds(-2)}
            ' The licence stand-in refuses, so the timer is started here as a licensed start does.
            backup.updatetimer.Start()
            ' The test passes once a timer tick has run the backup and moved nextruntime into the
            ' future.
            Assert.True(SpinWait.SpinUntil(Function() backup.nextruntime > Date.Now, 5000))
            ' The timer is stopped before the advertisement client is disposed at the end of the
            ' Using block.
            backup.updatetimer.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub TaskManagerRunsDueTaskOnceAndNoticeIsMailedOnce()
        ' The mailbox directory name is unique, so only mail from this run can be found there.
        Dim mailbox = Path.Combine(Path.GetTempPath, "rp-mail-" & Guid.NewGuid.ToString)
        ' The Mailbox handler stores each received message as a file in the maildir's "new"
        ' subdirectory. The checks below read from there.
        StartServer($"-m aiosmtpd -n -l 127.0.0.1:2526 -c aiosmtpd.handlers.Mailbox {mailbox}", 2526)
        RpServer.mailsettings = New EmailSettings With {.Server = New EmailServerSettings With {
            .server = "127.0.0.1", .port = "2526", .mailFrom = "rp@example.test", .mailTo = "admin@example.test", .firmwareRestoreFailure = True}}
        RpServer.taskManager = New TaskManager(1, 4)
        Try
            ' Without the licence a firmware request queues nothing.
            DeviceManagement.OnRequestDeviceUpdate("127.0.0.1", "firmware", "fw.bin", Date.Now.AddHours(1))
            ' ToJson lists the manager's queued tasks. The empty array shows the request was
            ' refused before anything was queued.
            Assert.Empty(JArray.Parse(RpServer.taskManager.ToJson))
            ' Nothing listens on port 9, so the due firmware update fails at its first request.
            Dim due As New FirmwareTask("127.0.0.1:9", "user", "secret", "fw.bin", Date.Now, New CancellationToken, "/fw", "Studio", "xNode")
            ' This task is due in an hour, so it must still be waiting while the due task runs and
            ' fails.
            Dim later As New FirmwareTask("127.0.0.1:9", "user", "", "fw.bin", Date.Now.AddHours(1), New CancellationToken, "/fw", "Studio", "xNode")
            DeviceManagement.Schedule(due, New CancellationTokenSource)
            DeviceManagement.Schedule(later, New CancellationTokenSource)
            ' The stored entry follows the task: it is updated once the status has changed.
            Assert.True(SpinWait.SpinUntil(Function() db.GetCollection(Of ITask)("deviceSchedule").FindAll.Any(Function(t) t.Guid = due.Guid AndAlso t.Status = TaskStatus.Failed), 10000))
            Assert.False(later.HasStarted)
            ' Once the due task has failed, only the later task is left in ToJson.
            Dim queued = JArray.Parse(RpServer.taskManager.ToJson)
            Assert.Equal(later.Guid, queued.Single.Value(Of String)("Guid"))

            Dim schedule = db.GetCollection(Of ITask)("deviceSchedule").FindAll.ToList
            ' The stored schedule keeps both entries: the failed one and the queued one.
            Assert.Equal(2, schedule.Count)

            Assert.True(SpinWait.SpinUntil(Function() Directory.Exists(Path.Combine(mailbox, "new")) AndAlso Directory.GetFiles(Path.Combine(mailbox, "new")).Length > 0, 10000))
            ' After the first mail appears, a one-second pause lets any second mail arrive. Single
            ' then proves the notice was sent once.
            Thread.Sleep(1000)
            Dim mail = IO.File.ReadAllText(Directory.GetFiles(Path.Combine(mailbox, "new")).Single)
            Assert.Contains("FirmwareTask Failed for Studio (127.0.0.1:9)", mail)
            Assert.Contains("admin@example.test", mail)

            ' The GUID is given in upper case, and the removal still has to succeed.
            Assert.True(RpServer.taskManager.RemoveTaskByGuid(later.Guid.ToUpper))
            Assert.Empty(JArray.Parse(RpServer.taskManager.ToJson))

            ' Finished tasks stay listed for a week but hold no slot: the fifth task of TaskManager(1, 4) runs.
            Dim more = Enumerable.Range(0, 4).Select(Function(i) New FirmwareTask("127.0.0.1:9", "user", "", "fw.bin", Date.Now, New CancellationToken, "/fw", "Studio", "xNode")).ToList
            more.ForEach(Sub(t) RpServer.taskManager.AddTask(t, New CancellationTokenSource))
            ' The last of the four runs only if the finished tasks before it hold no slot. The
            ' wait allows 20 seconds for it to fail.
            Assert.True(SpinWait.SpinUntil(Function() more.Last.Status = TaskStatus.Failed, 20000))

            ' Tasks added while another is removed by its identifier all stay queued.
            Dim added = Enumerable.Range(0, 500).Select(Function(i) New FirmwareTask("127.0.0.1:9", "user", "", "fw.bin", Date.Now.AddHours(1), New CancellationToken, "/fw", "Studio", "xNode")).ToList
            ' The adder thread queues 500 tasks while the main thread keeps adding and removing
            ' the same task by its GUID.
            Dim adder As New Thread(Sub() added.ForEach(Sub(t) RpServer.taskManager.AddTask(t, New CancellationTokenSource)))
            adder.Start()
            While adder.IsAlive
                RpServer.taskManager.AddTask(later, New CancellationTokenSource)
                RpServer.taskManager.RemoveTaskByGuid(later.Guid)
            End While
            ' All 500 must remain, with none lost to the concurrent removals and none left over
            ' from the add/remove loop.
            Assert.Equal(500, JArray.Parse(RpServer.taskManager.ToJson).Count)
        Finally
            ' Shutdown runs even when an assertion fails, so no task keeps running into the next
            ' test.
            RpServer.taskManager.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub FirmwareTaskFailsWhenDeviceShowsNoActiveBankAfterUpload()
        Dim page As New Net.HttpListener
        page.Prefixes.Add("http://127.0.0.1:8095/")
        page.Start()
        ' This listener answers every request with a form holding a FIRMWARE_BANK radio that is
        ' not checked.
        Call New Thread(Sub()
                            Try
                                While True
                                    Dim res = page.GetContext().Response
                                    Dim body = Text.Encoding.UTF8.GetBytes("<form><input type=""radio"" name=""FIRMWARE_BANK"" value=""0""></form>")
                                    res.OutputStream.Write(body, 0, body.Length)
                                    res.Close()
                                End While
                            Catch ex As Exception
                            End Try
                        End Sub) With {.IsBackground = True}.Start()
        ' The image file is written into "firmware" beside the test binaries, under the same name
        ' the task uploads.
        IO.File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware")).FullName, "fw.bin"), "image")
        Dim task As New FirmwareTask("127.0.0.1:8095", "user", "pw", "fw.bin", Date.Now, New CancellationToken, "/fw", "Studio", "xNode")
        ' Execute runs on its own thread, so Join can bound the whole update at 20 seconds.
        Dim run As New Thread(Sub() task.Execute(Nothing)) With {.IsBackground = True}
        run.Start()
        Try
            ' The upload is taken, then the polled page shows no checked bank: the update failed.
            Assert.True(run.Join(20000))
            Assert.Equal(TaskStatus.Failed, task.Status)
        Finally
            ' Stopping the listener makes GetContext throw. The catch-all handler then ends the
            ' serving thread.
            page.Stop()
        End Try
        ' An unreachable device answers False to the engine's bank requests.
        Assert.False(AxiaDeviceManagementFirmwareControl.SwitchFirmwareBankEngine_SelectBank("127.0.0.1:9", "1", "user", "pw"))
        Assert.False(AxiaDeviceManagementFirmwareControl.CommitFirmwareBankEngine_SelectBank("127.0.0.1:9", "1", "user", "pw"))
    End Sub

    <Fact>
    Public Sub FirmwareUpdatesAreListedAndDownloadedFromFtp()
        Dim ftpRoot = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "rp-ftp-" & Guid.NewGuid.ToString)).FullName
        ' The 200000 bytes come from a Random seeded with 1, so the content is the same on every
        ' run.
        Dim firmware = New Byte(199999) {}
        Call New Random(1).NextBytes(firmware)
        IO.File.WriteAllBytes(Path.Combine(ftpRoot, "xnode-2.9.2.tar"), firmware)
        ' This file does not match the pattern "xnode*", so it must not be listed.
        IO.File.WriteAllText(Path.Combine(ftpRoot, "readme.txt"), "not firmware")
        StartServer($"-m pyftpdlib -i 127.0.0.1 -p 2121 -d {ftpRoot}", 2121)
        DeviceManagement.patterns = JArray.Parse("[{""DeviceType"":""xNode"",""FileNamePattern"":""xnode*"",""UpdateSourceURL"":""ftp://127.0.0.1:2121/""}]")

        ' The upper-case "XNODE" is still expected to match the pattern's DeviceType "xNode" and
        ' list exactly one file.
        Dim result = DeviceManagement.ListUpdates("XNODE")
        Dim update = result.UpdatesAvailable.Single
        Assert.Equal("xnode-2.9.2.tar", update.FileName)
        Dim seen As New List(Of (DeviceFTPResult.DownloadState, Integer, Exception))
        ' The handler records the state, percentage and exception of each download event, in
        ' order.
        AddHandler result.UpdateFileDownloaded, Sub(s, e) seen.Add((e.UpdateInfo.State, e.UpdateInfo.DowloadedPercentage, e.Exception))
        result.DownloadFile(update)
        Assert.Equal(DeviceFTPResult.DownloadState.Downloading, seen.First.Item1)
        ' Mono sends SIZE without TYPE I, which FTP servers refuse, so the size and the percentage stay unknown.
        Assert.Equal(DeviceFTPResult.DownloadState.Completed, seen.Last.Item1)
        Assert.Null(seen.Last.Item3)
        ' The download must land byte for byte in "firmware" beside the test binaries.
        Assert.Equal(firmware, IO.File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware", "xnode-2.9.2.tar")))

        seen.Clear()
        ' The file does not exist on the server. The last event must report Failed and carry the
        ' exception.
        result.DownloadFile(New UpdateInfo("missing.tar", "ftp://127.0.0.1:2121"))
        Assert.Equal(DeviceFTPResult.DownloadState.Failed, seen.Last.Item1)
        Assert.NotNull(seen.Last.Item3)
    End Sub

    <Fact>
    Public Sub ShippedPatternsMatchTerminalsByNameKeyedByIp()
        ' This loads the patterns file that ships beside the application, not a test copy.
        DeviceManagement.patterns = JArray.Parse(IO.File.ReadAllText(Path.Combine(My.Application.Info.DirectoryPath, "devicepatterns.json")))
        Dim node As New LivewireTerminal(7, 0, Net.IPAddress.Parse("10.0.0.7"), 93, "Studio XNODE 1", 0)
        ' A name containing "XNODE" matches the xNode pattern. The "Console" terminal below
        ' matches none and is not added.
        DeviceManagement.MatchTerminal(node, False)
        DeviceManagement.MatchTerminal(New LivewireTerminal(8, 0, Net.IPAddress.Parse("10.0.0.8"), 93, "Console", 0), False)
        ' Managed terminals are keyed by the terminal's IP written as text.
        Dim managed = DeviceManagement.terminals("10.0.0.7")
        Assert.Equal("xNode", managed.DeviceType)
        Assert.Same(node, managed.Terminal)
        Assert.False(DeviceManagement.terminals.ContainsKey("10.0.0.8"))
        ' Calling with True removes the terminal that was matched before.
        DeviceManagement.MatchTerminal(node, True)
        Assert.False(DeviceManagement.terminals.ContainsKey("10.0.0.7"))
    End Sub

    <Fact>
    Public Sub DeviceManagementSocketRefusesWithoutLicence()
        Dim users = db.GetCollection(Of rpuser)("users")
        users.Insert(New rpuser With {.Username = "admin", .Password = PasswordHash.Encode("pw"), .isAdmin = True})
        users.Insert(New rpuser With {.Username = "guest", .Password = PasswordHash.Encode("pw")})
        Dim server As New WebSocketSharp.Server.HttpServer(Net.IPAddress.Loopback, 8093)
        server.AddWebSocketService(Of rpsocketdevicemgmt)("/", Function() New rpsocketdevicemgmt())
        server.Start()
        Try
            ' Each pair is a username and the first message it must receive. The admin passes
            ' authentication and is refused for lack of a licence; the guest fails authentication.
            For Each login In {("admin", "No Valid Licence found for Device Management"), ("guest", "Authentication failed.")}
                ' A websocket-sharp client drops a message that arrives just before the close frame.
                Using ws As New Net.WebSockets.ClientWebSocket
                    ' The credentials go in the query string of the connect URL.
                    ws.ConnectAsync(New Uri($"ws://127.0.0.1:8093/?username={login.Item1}&password=pw"), CancellationToken.None).Wait()
                    Dim buffer = New ArraySegment(Of Byte)(New Byte(999) {})
                    Dim got = ws.ReceiveAsync(buffer, CancellationToken.None).Result
                    Assert.Equal(login.Item2, Text.Encoding.UTF8.GetString(buffer.Array, 0, got.Count))
                    ' The second receive must be the close frame, which shows the server ends the
                    ' session after its one message.
                    Assert.Equal(Net.WebSockets.WebSocketMessageType.Close, ws.ReceiveAsync(buffer, CancellationToken.None).Result.MessageType)
                End Using
            Next
        Finally
            server.Stop()
        End Try
    End Sub
End Class
