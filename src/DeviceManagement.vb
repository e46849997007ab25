Option Compare Text

Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Joins device management to the program: the managed devices Http serves (one pattern from
''' devicepatterns.json per Livewire terminal whose name contains the pattern's DeviceType, keyed by
''' IP), the handlers of Http's device events, which queue tasks on RpServer.taskManager and keep them
''' in "deviceSchedule", and each task's status changes, sent to the device-management websocket and
''' as e-mail notices.
''' </summary>
Public NotInheritable Class DeviceManagement
    Public Shared server As DordaTro.RemotePlay.Http
    Public Shared patterns As New JArray
    Public Shared terminals As New Dictionary(Of String, AxiaDeviceManagementPattern)

    ''' <summary>
    ''' Reads devicepatterns.json beside the program and matches the terminals known now and those
    ''' the Livewire client reports later. The start hands the result to Http.
    ''' </summary>
    Public Shared Function LoadTerminals(advd As LivewireAdvertismentClient) As Dictionary(Of String, AxiaDeviceManagementPattern)
        patterns = JArray.Parse(IO.File.ReadAllText(IO.Path.Combine(My.Application.Info.DirectoryPath, "devicepatterns.json")))
        For Each term In advd.Terminals.Values.ToList
            MatchTerminal(term, False)
        Next
        AddHandler advd.TerminalChanged, Sub(s, e) MatchTerminal(e.Terminal, e.Removed)
        Return terminals
    End Function

    Public Shared Sub MatchTerminal(term As LivewireTerminal, removed As Boolean)
        Dim ip = term.IpAddress.ToString
        SyncLock terminals
            If removed Then terminals.Remove(ip)
            If removed OrElse terminals.ContainsKey(ip) Then Return
            Dim found = patterns.FirstOrDefault(Function(p) InStr(term.TerminalName, p.Value(Of String)("DeviceType")) > 0)
            If found Is Nothing Then Return
            Dim device = found.ToObject(Of AxiaDeviceManagementPattern)()
            device.Terminal = term
            terminals(ip) = device
        End SyncLock
    End Sub

    ''' <summary>
    ''' The firmware files at the device type's UpdateSourceURL (an FTP folder) whose names match its
    ''' FileNamePattern.
    ''' </summary>
    Public Shared Function ListUpdates(deviceType As String) As DeviceFTPResult
        Dim p = patterns.FirstOrDefault(Function(x) x.Value(Of String)("DeviceType") = deviceType)
        Dim result As New DeviceFTPResult With {.DeviceType = deviceType, .UpdateSourceURL = p?.Value(Of String)("UpdateSourceURL")}
        If result.UpdateSourceURL Is Nothing Then Return result
        Dim request = DirectCast(WebRequest.Create(result.UpdateSourceURL), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.Credentials = New NetworkCredential("anonymous", "iprobe@axiaaudio.com")
        Using response = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
            Dim name = reader.ReadLine()
            While name IsNot Nothing
                name = IO.Path.GetFileName(name)
                If name Like p.Value(Of String)("FileNamePattern") Then result.UpdatesAvailable.Add(New UpdateInfo(name, result.UpdateSourceURL.TrimEnd("/"c)))
                name = reader.ReadLine()
            End While
        End Using
        Return result
    End Function

    ''' <summary>The device's entry in "devicebackup", else the default device user and password.</summary>
    Private Shared Function Credentials(ip As String) As (user As String, password As String)
        Dim cred = RpServer.settings.db.GetCollection(Of RPDeviceCred)("devicebackup").FindOne(Function(c) c.DeviceIP.Equals(ip))
        If cred Is Nothing Then Return (RpServer.settings.defaultusername, RpServer.settings.defaultpassword)
        Return (cred.User, PasswordHash.Decode(cred.Password))
    End Function

    ''' <summary>Http's requestDeviceUpdate: kind "firmware", "xml" or "restore" (payload is a backup file name).</summary>
    Public Shared Sub OnRequestDeviceUpdate(ip As String, kind As String, payload As String, startTime As Date)
        If Not EPLicence.DeviceMgmt Then
            RpServer.logger.Info("[TaskManager] - No Valid Licence found for Device Management")
            Return
        End If
        Dim device As AxiaDeviceManagementPattern = Nothing
        terminals.TryGetValue(ip, device)
        Dim c = Credentials(ip)
        Dim cts As New CancellationTokenSource
        Dim name = device?.Terminal?.TerminalName
        If kind = "firmware" Then
            Schedule(New FirmwareTask(ip, c.user, c.password, payload, startTime, cts.Token, device?.AmcFirmwareManager, name, device?.DeviceType), cts)
        ElseIf kind = "restore" Then
            Dim file = Helpers.SearchFiles(IO.Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups"), payload).FirstOrDefault
            If file Is Nothing Then
                RpServer.logger.Error($"[TaskManager] - Backup file {payload} not found for restore on IP {ip}")
                Return
            End If
            Schedule(New XMLRestoreTask(ip, c.user, c.password, IO.File.ReadAllText(file.FullPath), startTime, cts.Token, device?.AmcConfigurationManager, name, device?.DeviceType), cts)
        Else
            Schedule(New XMLTask(ip, c.user, c.password, payload, startTime, cts.Token, device?.AmcConfigurationManager, name, device?.DeviceType), cts)
        End If
    End Sub

    ''' <summary>Http's requestDeviceDownload: a configuration backup of the device.</summary>
    Public Shared Sub OnRequestDeviceDownload(ip As String, startTime As Date)
        Dim device As AxiaDeviceManagementPattern = Nothing
        terminals.TryGetValue(ip, device)
        Dim c = Credentials(ip)
        Dim cts As New CancellationTokenSource
        Schedule(New XMLBackupTask(ip, c.user, c.password, startTime, cts.Token, device?.AmcConfigurationManager, device?.Terminal?.TerminalName, device?.DeviceType), cts)
    End Sub

    Public Shared Sub Schedule(task As ITask, cts As CancellationTokenSource)
        AddHandler task.StatusChanged, AddressOf OnStatusChanged
        RpServer.settings.db.GetCollection(Of ITask)("deviceSchedule").Insert(task)
        RpServer.taskManager.AddTask(task, cts)
    End Sub

    ''' <summary>Keeps the task's entry in "deviceSchedule" current, tells the device-management websocket and sends the notice.</summary>
    Public Shared Sub OnStatusChanged(sender As Object, e As TaskStatusChangedEventArgs)
        Dim task As ITask = sender
        Try
            RpServer.settings.db.GetCollection(Of ITask)("deviceSchedule").Update(task)
            server?.BroadcastMessageDeviceManagement(JsonConvert.SerializeObject(New With {task.Guid, task.IP, task.TerminalName, task.TaskType, .Status = e.NewStatus.ToString, task.ErrorMessage}))
        Catch ex As Exception
            RpServer.logger.Error("[TaskManager] - Status update failed: " & ex.Message)
        End Try
        SendNotice(sender, e)
    End Sub

    ''' <summary>
    ''' E-mails mailTo when a task completes or fails and mailsettings.Server asks for that notice
    ''' (backup: XMLBackupTask, firmware: FirmwareTask, restore: the XML tasks).
    ''' </summary>
    Public Shared Sub SendNotice(sender As Object, e As TaskStatusChangedEventArgs)
        Dim s = mailsettings?.Server
        Dim task = TryCast(sender, ITask)
        Dim ok = e.NewStatus = TaskStatus.Completed
        If s Is Nothing OrElse task Is Nothing OrElse Not (ok OrElse e.NewStatus = TaskStatus.Failed) Then Return
        If TypeOf task Is XMLBackupTask Then
            If Not If(ok, s.backupSuccess, s.backupFailure) Then Return
        ElseIf TypeOf task Is FirmwareTask Then
            If Not If(ok, s.firmwareRestoreSuccess, s.firmwareRestoreFailure) Then Return
        ElseIf Not If(ok, s.restoreSuccess, s.restoreFailure) Then
            Return
        End If
        Dim subject = $"Remote Play - {task.TaskType} {e.NewStatus} for {task.TerminalName} ({task.IP})"
        Dim body = $"<p>{WebUtility.HtmlEncode(subject)}</p><p>Start time: {task.StartTime}</p><p>{WebUtility.HtmlEncode(task.ErrorMessage)}</p>"
        Helpers.TestEmail(subject, body)
    End Sub
End Class
