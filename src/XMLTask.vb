' Pushes an XML payload to one device, provided device management is licensed. Execute picks the
' route by DeviceType: "PC Windows Driver" devices get a TcpLWSendConfig sender whose progress
' arrives later through a shared event, and all others get an HTTP POST with Basic credentials
' whose reply sets the status at once. Every real change of Status raises StatusChanged, so
' listeners see transitions rather than repeats. The cancellation token given at construction is
' used only by the HTTP post.
Option Compare Text
Imports log4net
Public Class XMLTask
    Implements ITask

    Public Property IP As String Implements ITask.IP

    Public Property TaskType As String Implements ITask.TaskType

    Public Property Payload As String Implements ITask.Payload

    ''' <summary>
    ''' Writing this public field directly changes the status without raising StatusChanged; only
    ''' the Status setter notifies.
    ''' </summary>
    Public _status As TaskStatus
    Public Property Status As TaskStatus Implements ITask.Status
        Get
            Return _status
        End Get
        Set(value As TaskStatus)
            ' Assigning the value the task already holds raises nothing, so two Failed assignments
            ' in a row produce one event.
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
    Private _sendConfig As TcpLWSendConfig


    Public Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs) Implements ITask.StatusChanged
    Public Property TerminalName As String Implements ITask.TerminalName

    Public Property DeviceType As String Implements ITask.DeviceType

    Public Property Guid As String Implements ITask.Guid

    Public Property Id As Integer Implements ITask.Id

    Public Property Username As String Implements ITask.Username

    Public Property Password As String Implements ITask.Password
    Public Property ErrorMessage As String = "" Implements ITask.ErrorMessage

    ''' <summary>
    ''' Sets only TaskType; the token stays at its default, which never cancels.
    ''' </summary>
    Sub New()
        TaskType = "RemotePlayerServer.XMLTask"
    End Sub

    Sub New(ip As String, username As String, password As String, payload As String, startTime As Date, cancellationToken As System.Threading.CancellationToken, url As String, terminalName As String, deviceType As String, Optional oldguid As String = Nothing)
        TaskType = "RemotePlayerServer.XMLTask"
        Me.IP = ip
        Me.TerminalName = terminalName
        Me.DeviceType = deviceType
        Me.URL = url
        Me.Username = username
        Me.Password = password
        Me.Payload = payload
        Me.StartTime = startTime
        Me.HasStarted = False
        Me._cancellationToken = cancellationToken
        ' Passing an existing guid lets this object keep that identity; otherwise it gets a fresh
        ' one.
        If oldguid Is Nothing Then


            Me.Guid = System.Guid.NewGuid.ToString
        Else
            Me.Guid = oldguid
        End If

    End Sub
    Public Sub Execute(stateInfo As Object) Implements ITask.Execute
        ' Without the licence, Execute only logs and leaves Status as it was.
        If EPLicence.DeviceMgmt = True Then
            ' Option Compare Text makes this match case-insensitive, so "pc windows driver" also
            ' takes the TCP route.
            If DeviceType = "PC Windows Driver" Then


                RpServer.logger.Info(String.Format("[TaskManager] - Running XML Task for device {0} on IP {1}, type XMLTask, Port 93 {2}", TerminalName, IP.ToString, IP))
                Try
                    ' The sender receives the current Status. If its constructor throws an
                    ' XmlException, the task fails before any handler is attached, so the shared
                    ' event never reaches this task.
                    _sendConfig = New TcpLWSendConfig(IP, Payload, Status)
                Catch ex As Xml.XmlException
                    Status = TaskStatus.Failed
                    Exit Sub
                End Try
                ' On this path, status comes back only through OnSendConfigStatusChanged via the shared
                ' sender event; it takes only this task's sender and removes itself once the send has ended.
                AddHandler TcpLWSendConfig.StatusChanged, AddressOf OnSendConfigStatusChanged
            Else
                Dim client As New Net.Http.HttpClient
                ' The header carries the Base64 of ASCII "user:pass", e.g. "admin" and "pw" encode
                ' "admin:pw". Characters outside ASCII become '?'.
                client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue(
       "Basic", Convert.ToBase64String(
       System.Text.Encoding.ASCII.GetBytes(
       $"{Username}:{Password}")))
                RpServer.logger.Info(String.Format("[TaskManager] - Running XML Task for device {0} on IP {1}, type XMLTask, url http://{2}/{3}",
                                                    TerminalName, IP.ToString, IP, URL))

                ' InProgress is raised before the blocking post, so listeners see it while the
                ' request is pending.
                Status = TaskStatus.InProgress

                Try
                    ' GetResult blocks this worker thread until the response arrives or the token
                    ' cancels it.
                    Dim postResult As Net.Http.HttpResponseMessage = client.PostAsync($"http://{IP}/{URL}",
                                                  New Net.Http.StringContent(Payload, Text.Encoding.UTF8, "text/xml"),
                                        _cancellationToken).GetAwaiter().GetResult()

                    ' Only 204 No Content counts as success. A 200 OK with a body is logged with
                    ' its code and marked Failed.
                    If postResult.StatusCode = Net.HttpStatusCode.NoContent Then
                        Status = TaskStatus.Completed
                        RpServer.logger.Info(String.Format("[TaskManager] - Task successfully completed for device {0} on IP {1}, type XMLTask, deviceType {2}", TerminalName, IP.ToString, DeviceType))
                    Else
                        RpServer.logger.Info(String.Format("[TaskManager] - Task failed for device {0} on IP {1}, type XMLTask, deviceType {2}, errorCode {3}", TerminalName, IP.ToString, DeviceType, postResult.StatusCode))
                        Status = TaskStatus.Failed
                    End If

                Catch Oce As OperationCanceledException
                    RpServer.logger.Info(String.Format("[TaskManager] - Task failed for device {0} on IP {1}, type XMLTask, deviceType {2}, errorCode OperationCancelled Exception", TerminalName, IP.ToString, DeviceType))
                    Status = TaskStatus.Failed
                Catch ex As Exception
                    RpServer.logger.Info(String.Format("[TaskManager] - Task failed for device {0} on IP {1}, type XMLTask, deviceType {2}, errorCode {3}", TerminalName, IP.ToString, DeviceType, ex.Message))
                    Status = TaskStatus.Failed
                Finally
                    ' The client is disposed on success, failure and cancellation alike.
                    client.Dispose()
                End Try
            End If
        Else
            RpServer.logger.Info("[TaskManager] - No Valid Licence found for Device Management")

        End If
    End Sub

    Private Sub OnSendConfigStatusChanged(s As Object, e As TaskStatusChangedEventArgs)
        ' The event is shared by every sender, so the reference check keeps other tasks' updates
        ' out of this task.
        If s IsNot _sendConfig Then Exit Sub
        Status = e.NewStatus
        ' Intermediate statuses keep the handler attached; only Completed or Failed detach it.
        If e.NewStatus = TaskStatus.Completed OrElse e.NewStatus = TaskStatus.Failed Then RemoveHandler TcpLWSendConfig.StatusChanged, AddressOf OnSendConfigStatusChanged
    End Sub

End Class
