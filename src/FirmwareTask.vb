' Runs a firmware update on a network device over HTTP in three stages inside Execute: make sure a
' firmware bank is committed, upload the payload file, then poll the device's status page until
' the update ends or five minutes pass. Helper calls on AxiaDeviceManagementFirmwareControl do the
' commit checks and the upload, while a timer callback reads the returned HTML and moves Status
' through the update phases. Every change of Status raises StatusChanged, which is how callers
' follow progress, and Execute blocks its calling thread until it settles. Option Compare Text
' makes the = comparisons on page text case-insensitive.
Option Compare Text

Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Timers
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Threading.Tasks
Imports log4net


Public Class FirmwareTask
    Implements ITask

    Public Property IP As String Implements ITask.IP
    Public Property Payload As String Implements ITask.Payload
    Private _status As TaskStatus
    Public Property Status As TaskStatus Implements ITask.Status
        Get
            Return _status
        End Get
        Set(value As TaskStatus)
            ' Because only a real change raises StatusChanged, a poll that reports the same phase
            ' again notifies listeners just once.
            If _status <> value Then
                _status = value
                RaiseEvent StatusChanged(Me, New TaskStatusChangedEventArgs(value))
            End If
        End Set
    End Property
    Public Property StartTime As Date Implements ITask.StartTime
    Public Property HasStarted As Boolean Implements ITask.HasStarted
    Public Property URL As String Implements ITask.URL
    Public Property TerminalName As String Implements ITask.TerminalName
    Public Property DeviceType As String Implements ITask.DeviceType

    Public Property Guid As String Implements ITask.Guid
    Public Property Id As Integer Implements ITask.Id
    Public Property Username As String Implements ITask.Username
    Public Property Password As String Implements ITask.Password

    Public Property TaskType As String = "RemotePlayerServer.FirmwareTask" Implements ITask.TaskType
    Public Property ErrorMessage As String = "" Implements ITask.ErrorMessage

    Private _cancellationToken As System.Threading.CancellationToken

    Sub New()
    End Sub

    ''' <summary>
    ''' Stores the connection and schedule details with HasStarted False; a given oldguid is kept as
    ''' Guid, otherwise a fresh Guid is generated.
    ''' </summary>
    Sub New(ip As String, username As String, password As String, payloadFilename As String, startTime As Date, cancellationToken As System.Threading.CancellationToken, url As String, terminalName As String, deviceType As String, Optional oldguid As String = Nothing)
        Me.IP = ip
        Me.TerminalName = terminalName
        Me.DeviceType = deviceType
        Me.URL = url
        Me.Username = username
        Me.Password = password
        Me.Payload = payloadFilename
        Me.StartTime = startTime
        Me.HasStarted = False
        Me._cancellationToken = cancellationToken
        If oldguid Is Nothing Then
            Guid = System.Guid.NewGuid().ToString()
        Else
            Guid = oldguid
        End If
    End Sub

    Public Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs) Implements ITask.StatusChanged

    Public Sub Execute(stateInfo As Object) Implements ITask.Execute
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so Status can change from
        ' the callback while Execute sleeps in its wait loop.
        Dim pollingTimer As Timer = New Timer(5000) ' Poll every 5 seconds
        Status = TaskStatus.InProgress
        Dim firmwareClient As New HttpClient()
        firmwareClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{Username}:{Password}")))

        Dim successfulCommit As Boolean = False
        ' The stopwatch starts before the commit stage, so the five-minute limit checked later
        ' also covers commit retries and the upload, not only polling.
        Dim elapsedWatch = System.Diagnostics.Stopwatch.StartNew()

        Try
            ' Check if the device needs to commit to Bank 0
            RpServer.logger.Info($"[TaskManager] - Checking if Firmware needs to be committed to Bank 0 on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
            ' Item1 True means a commit is still needed and Item2 is the bank value passed to the
            ' select call; False is treated as already committed.
            Dim firmwareBankStatus As (Boolean, Integer) = AxiaDeviceManagementFirmwareControl.CheckForCommitInput(URL, IP, Username, Password)
            If Not firmwareBankStatus.Item1 Then
                RpServer.logger.Info($"[TaskManager] - Firmware already committed to Bank 0 on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                successfulCommit = True
            Else
                Dim attempt = 0

                ' Up to five attempts with a one-second pause after each failure; five failures
                ' leave attempt at 5 and successfulCommit False, which reaches the failure branch
                ' at the end.
                While attempt < 5 AndAlso Not successfulCommit
                    RpServer.logger.Info($"[TaskManager] - Attempt {attempt}: Committing firmware on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")

                    If AxiaDeviceManagementFirmwareControl.CommitFirmwareBank_SelectBank(URL, IP, firmwareBankStatus.Item2, Username, Password) Then
                        RpServer.logger.Info($"[TaskManager] - Firmware successfully committed to Bank 0 on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                        successfulCommit = True
                    Else
                        attempt += 1
                        Threading.Thread.Sleep(1000)
                    End If
                End While
            End If

            If successfulCommit Then
                ' Assuming the firmware was committed to Bank 1, get the status of bank 2 and if not commited commit
                firmwareBankStatus = AxiaDeviceManagementFirmwareControl.CheckForCommitInput(URL, IP, Username, Password)
                If Not firmwareBankStatus.Item1 Then

                    Dim uploadResponse As HttpResponseMessage = AxiaDeviceManagementFirmwareControl.CommitFirmware(URL, IP, Payload, Username, Password)
                    ' A non-success upload response sets Failed with no log line and leaves
                    ' ErrorMessage empty.
                    If Not uploadResponse.IsSuccessStatusCode Then
                        Me.Status = TaskStatus.Failed
                    Else
                        RpServer.logger.Info($"[TaskManager] - Successfully committed firmware {Payload} to Bank 1 on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")

                        ' Setup polling timer to monitor firmware status on Bank 1
                        pollingTimer.Enabled = True
                        pollingTimer.Start()

                        ' Each tick stops the timer first and restarts it at the end, even after a
                        ' caught exception, so polls never overlap and the next one starts 5 s
                        ' after the previous one finishes.
                        AddHandler pollingTimer.Elapsed, Sub(sender, e)
                                                             Try
                                                                 pollingTimer.Stop()

                                                                 Dim handler As New HttpClientHandler() With {
                                                                     .AllowAutoRedirect = False
                                                                 }
                                                                 ' A new client for each poll with a 10-second
                                                                 ' timeout; a timeout surfaces as
                                                                 ' TaskCanceledException, which is swallowed so the
                                                                 ' next tick simply tries again.
                                                                 Dim client As New HttpClient(handler) With {
                                                                     .Timeout = TimeSpan.FromSeconds(10)
                                                                 }

                                                                 ' URL is appended directly after the host, so it
                                                                 ' must carry its own leading slash; a URL of /status
                                                                 ' gives the host followed by /status.
                                                                 Dim requestUrl As String = $"http://{Me.IP}" & Me.URL

                                                                 client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{Me.Username}:{Me.Password}")))
                                                                 client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
                                                                 client.DefaultRequestHeaders.Add("Expect", "100-continue")
                                                                 client.DefaultRequestHeaders.ConnectionClose = False

                                                                 Dim response As HttpResponseMessage = client.GetAsync(requestUrl).GetAwaiter().GetResult()

                                                                 If response.IsSuccessStatusCode Then
                                                                     Dim content As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                                                                     ' While the device shows its progress table the
                                                                     ' status moves through the phases; once that text is
                                                                     ' gone, the bank selection page decides the final
                                                                     ' result.
                                                                     If content.Contains("Firmware update progress") Then
                                                                         UpdateTaskStatusFromHtml(content)
                                                                     Else
                                                                         CheckIfFirmwareBankIsActive(content)
                                                                     End If
                                                                 Else
                                                                     ' Any non-success HTTP status ends polling as
                                                                     ' Failed, because the wait loop exits on Failed.
                                                                     Me.Status = TaskStatus.Failed
                                                                 End If
                                                             Catch ex As TaskCanceledException
                                                             Catch ex As Exception
                                                             End Try
                                                             pollingTimer.Start()
                                                         End Sub


                        ' Intermediate phases keep the loop sleeping; it exits on Completed or
                        ' Failed from the callback, or once 300000 ms (five minutes) have passed
                        ' since Execute began.
                        While Me.Status <> TaskStatus.Completed And Me.Status <> TaskStatus.Failed And elapsedWatch.ElapsedMilliseconds < 300000
                            Threading.Thread.Sleep(1000)
                        End While

                        ' Stop the timer after the loop
                        pollingTimer.Stop()
                        pollingTimer.Dispose()

                        ' The timeout branch takes precedence over a Failed set at the same moment
                        ' and overwrites ErrorMessage; a Failed set by polling before the limit
                        ' passes through here with no log or message.
                        If Me.Status <> TaskStatus.Completed And elapsedWatch.ElapsedMilliseconds >= 300000 Then
                            RpServer.logger.Info($"[TaskManager] - Failed to Verify Firmware Commit after 5 mins on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                            ErrorMessage = "Failed to Verify Firmware Commit after 5 mins"
                            Me.Status = TaskStatus.Failed
                        ElseIf Me.Status = TaskStatus.Completed Then
                            RpServer.logger.Info($"[TaskManager] - Succesfully Updated Firmware on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                        ElseIf Me.Status <> TaskStatus.Failed Then
                            RpServer.logger.Info($"[TaskManager] - Failed to Update Firmware on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                        End If
                    End If

                Else
                    RpServer.logger.Info($"[TaskManager] - Failed to verify commit status for Bank 1 after firmware update on Device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                    Me.Status = TaskStatus.Failed
                    ErrorMessage = "Failed to verify commit status for Bank 1 after firmware update"
                End If
            Else
                RpServer.logger.Info($"[TaskManager] - Failed to commit firmware after 5 attempts for device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}")
                Me.Status = TaskStatus.Failed
                ErrorMessage = "Failed to commit firmware after 5 attempts"
            End If

        Catch ex As Exception
            ' Any exception escaping the stages, including from the helper calls, is logged at
            ' Info level and becomes Failed, with its message kept in ErrorMessage.
            RpServer.logger.Info($"[TaskManager] - Exception occurred for device {TerminalName} on IP {IP.ToString()}, type FirmwareTask, deviceType {DeviceType}: {ex.Message}")
            ErrorMessage = $"Exception occurred: {ex.Message}"
            Me.Status = TaskStatus.Failed
        Finally
            ' Runs on every exit path, so polling also stops when an exception skipped the normal
            ' stop after the wait loop.
            firmwareClient.Dispose()
            elapsedWatch.Stop()
            pollingTimer.Stop()
        End Try
    End Sub

    Private Sub UpdateTaskStatusFromHtml(htmlContent As String)
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
        htmlDoc.LoadHtml(htmlContent)

        ' Phase labels to look for in the device's progress table, each mapped to the Status shown
        ' while that phase is in progress.
        Dim statusMapping = New Dictionary(Of String, TaskStatus) From {
            {"Receiving package", TaskStatus.ReceivingPackage},
            {"Reading package", TaskStatus.ReadingPackage},
            {"Uncompressing files", TaskStatus.UncompressingFiles},
            {"Removing old version", TaskStatus.RemovingOldVersion},
            {"Updating system", TaskStatus.UpdatingSystem},
            {"Updating services", TaskStatus.UpdatingServices},
            {"Rebooting", TaskStatus.Rebooting}
        }

        For Each kvp As KeyValuePair(Of String, TaskStatus) In statusMapping
            ' Picks the second cell of the first row that has a cell whose text contains the
            ' label; a label missing from the page is skipped.
            Dim statusRow = htmlDoc.DocumentNode.SelectSingleNode($"//tr[td[contains(text(), '{kvp.Key}')]]/td[2]")
            If statusRow IsNot Nothing Then
                Dim statusValue = statusRow.InnerText.Trim
                ' Option Compare Text makes this check case-insensitive; a row Updating system
                ' with In Progress sets UpdatingSystem and ends the scan. When no row is in
                ' progress, Status stays unchanged until the next poll.
                If statusValue = "in progress" Then
                    Me.Status = kvp.Value
                    Exit For
                ElseIf statusValue = "done" Then
                    ' Continue to the next status for next poll
                End If
            End If
        Next
    End Sub

    Private Sub CheckIfFirmwareBankIsActive(htmlContent As String)
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
        htmlDoc.LoadHtml(htmlContent)

        ' Any input named FIRMWARE_BANK that carries a checked attribute counts as success; a page
        ' without one sets Failed, which ends the wait loop in Execute.
        Dim checkedRadio As HtmlAgilityPack.HtmlNodeCollection = htmlDoc.DocumentNode.SelectNodes("//input[@name='FIRMWARE_BANK' and @checked]")
        If checkedRadio IsNot Nothing AndAlso checkedRadio.Count > 0 Then
            Me.Status = TaskStatus.Completed
            Exit Sub
        End If
        Me.Status = TaskStatus.Failed
    End Sub


End Class
