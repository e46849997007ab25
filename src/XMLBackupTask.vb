' Backs up a device's configuration, written to a new directory through Helpers, when
' EPLicence.DeviceMgmt allows it. Devices of type PC Windows Driver are handed to
' TcpLWBackupConfig, whose events set the final Status. Every other device is fetched over HTTP,
' first from the configured URL and then from whatever Helpers.AddBackupsToURLS puts in the list,
' and the fetch stops at the first 200 response. Status changes raise StatusChanged, and Option
' Compare Text makes the = and <> string checks case-insensitive.
Option Compare Text

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks
Imports log4net
Imports Newtonsoft.Json.Linq

Public Class XMLBackupTask
    Implements ITask

    Public Property IP As String Implements ITask.IP
    Public Property TaskType As String = "RemotePlayerServer.XMLBackupTask" Implements ITask.TaskType
    Public Property Payload As String Implements ITask.Payload
    ''' <summary>
    ''' The field is Public, so writing it directly skips the setter and raises no StatusChanged.
    ''' </summary>
    Public _status As TaskStatus
    Public Property Status As TaskStatus Implements ITask.Status
        Get
            Return _status
        End Get
        Set(value As TaskStatus)
            ' The event fires only on a real change, so assigning the current value again raises
            ' nothing.
            If _status <> value Then
                _status = value
                RaiseEvent StatusChanged(Me, New TaskStatusChangedEventArgs(value))
            End If
        End Set
    End Property
    Public Property StartTime As Date Implements ITask.StartTime
    Public Property HasStarted As Boolean Implements ITask.HasStarted
    Public Property URL As String Implements ITask.URL
    Private _cancellationToken As System.Threading.CancellationToken

    Public Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs) Implements ITask.StatusChanged

    Public Property TerminalName As String Implements ITask.TerminalName
    Public Property DeviceType As String Implements ITask.DeviceType
    Public Property Guid As String Implements ITask.Guid
    Public Property Id As Integer Implements ITask.Id
    Public Property Username As String Implements ITask.Username
    Public Property Password As String Implements ITask.Password
    Public Property ErrorMessage As String = "" Implements ITask.ErrorMessage


    Sub New()
    End Sub
    ''' <summary>
    ''' A given oldguid is kept as Guid; otherwise a new one is generated.
    ''' </summary>
    Sub New(ip As String, username As String, password As String, startTime As Date, cancellationToken As System.Threading.CancellationToken, url As String, terminalName As String, deviceType As String, Optional oldguid As String = Nothing)
        Me.IP = ip
        Me.TerminalName = terminalName
        Me.DeviceType = deviceType

        ' Removes every occurrence of the AMC1.0:default? text; for example
        ' AMC1.0:default?backup.xml becomes backup.xml, later requested as /backup.xml. A Nothing
        ' url becomes empty, and Execute skips an empty URL.
        If url IsNot Nothing Then
            Me.URL = url.Replace("AMC1.0:default?", "")
        Else
            Me.URL = ""
        End If
        Me.Username = username
        Me.Password = password
        Me.StartTime = startTime
        Me.HasStarted = False
        Me._cancellationToken = cancellationToken
        If oldguid Is Nothing Then
            Guid = System.Guid.NewGuid().ToString()
        Else
            Guid = oldguid
        End If
    End Sub

    Sub Execute(stateInfo As Object) Implements ITask.Execute
        Dim urls As List(Of String) = New List(Of String)
        Dim success As Boolean = False
        ' Without the licence only a log line is written and Status stays as it was, so listeners
        ' get no final state.
        If EPLicence.DeviceMgmt Then
            Status = TaskStatus.InProgress
            If DeviceType = "PC Windows Driver" Then
                ' On this path the handlers attached right after construction are the only source
                ' of Completed or Failed.
                Dim backupConfig = New TcpLWBackupConfig(IP, Helpers.createNewDirectory(), DeviceType, TerminalName)
                AddHandler backupConfig.FailedConnect, Sub()
                                                           Status = TaskStatus.Failed
                                                       End Sub
                AddHandler backupConfig.SuccessfulBackup, Sub()
                                                              Status = TaskStatus.Completed
                                                          End Sub
                AddHandler backupConfig.Failed, Sub()
                                                    Status = TaskStatus.Failed
                                                End Sub
                success = True
                ' Returns before the shared status block below, so success is never read on this
                ' path and the outcome comes from the events alone.
                Exit Sub
            Else
                If URL <> "" Then
                    urls.Add(URL)
                End If
                ' The configured URL, when present, is added first, so it is tried before anything
                ' AddBackupsToURLS contributes.
                Helpers.AddBackupsToURLS(urls)

                For i = 0 To urls.Count - 1
                    Dim resp As String = Nothing
                    Dim u = urls(i)
                    ' Relative paths get a leading slash so they join the host correctly;
                    ' config.xml becomes /config.xml.
                    If Not u.StartsWith("/") Then
                        u = "/" & u
                    End If
                    Try
                        ' Redirects are not followed, so a redirect response counts as non-200 and
                        ' the next URL is tried.
                        Dim handler As New HttpClientHandler() With {
                        .AllowAutoRedirect = False
                        }

                        Dim client As New HttpClient(handler)

                        Dim requestUrl As String = $"http://{IP}{u}"

                        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{Username}:{Password}")))
                        client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
                        client.DefaultRequestHeaders.ConnectionClose = False

                        RpServer.logger.Info($"[TaskManager] - Backing XML Config using URL: {u} on Device {TerminalName} on IP {IP.ToString()}, type ConfigBackupTask, deviceType {DeviceType}")
                        ' Blocks the task thread on the request; the body is read before the
                        ' status is checked, and an exception here moves on to the next URL.
                        Dim response As HttpResponseMessage = client.GetAsync(requestUrl).GetAwaiter().GetResult()
                        Dim content As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        response.Dispose()
                        client.Dispose()

                        If response.StatusCode = Net.HttpStatusCode.OK Then
                            ' Successful response
                            resp = content
                        Else
                            ' Handle non-200 status
                            resp = Nothing
                            RpServer.logger.Info($"[TaskManager] - Expected HTTP 200, but got: {response.StatusCode} for URL: {u} for IP: {IP} on Device {TerminalName}, type ConfigBackupTask, deviceType {DeviceType}")
                        End If
                    Catch ex As Exception
                        RpServer.logger.Error($"[TaskManager] - {IP} - Failed to get XMLConfig:  " & ex.ToString)
                        resp = Nothing
                    End Try

                    ' The loop ends at the first 200 response either way: a successful write marks
                    ' success, while a failed write records ErrorMessage and fails the task
                    ' without trying later URLs.
                    If resp IsNot Nothing Then
                        If Helpers.writeXML(Helpers.createNewDirectory(), resp, DeviceType, IP, TerminalName) Then
                            success = True
                            Exit For
                        Else
                            ErrorMessage = $"[TaskManager] - Failed to Write XML for URL: {u} for IP: {IP} on Device {TerminalName}, type ConfigBackupTask, deviceType {DeviceType}"
                        End If
                        Exit For
                    End If
                Next
            End If

            ' Completed only when a body was written; all URLs failing, an empty list or a write
            ' failure gives Failed.
            If success Then
                Status = TaskStatus.Completed
            Else
                Status = TaskStatus.Failed
            End If
        Else
            RpServer.logger.Info("[TaskManager] - No Valid Licence found for Device Management")
        End If

    End Sub
End Class
