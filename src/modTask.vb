' Runs scheduled device tasks. Callers enqueue ITask entries, each paired with a cancellation
' source, through AddTask. A one-second timer starts at most one due task per tick on the thread
' pool, bounded by a semaphore sized to the maximum concurrency. Started tasks move to a running
' list, where cancellation by GUID and Shutdown reach them, and cleanup drops finished ones once
' their start time is over a week old. XMLRestoreTask pushes an XML payload to a device, either
' over HTTP with basic authentication or through TcpLWSendConfig for one device type, and reports
' progress through Status and StatusChanged.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports Newtonsoft.Json

Public Class TaskManager
    Private _minConcurrency As Integer
    Private _maxConcurrency As Integer
    ''' <summary>
    ''' Pending tasks, each paired with the source that RemoveTaskByGuid and Shutdown cancel. Code
    ''' here also locks this object, so the rebuild in RemoveTaskByGuid cannot interleave with
    ''' AddTask or ManageTasks.
    ''' </summary>
    Private _tasks As ConcurrentQueue(Of (ITask, CancellationTokenSource))
    ''' <summary>
    ''' Tasks that have been started, in a plain List guarded by SyncLock on itself. Entries stay
    ''' after they finish until CleanUpFinishedTasks drops them or RemoveTaskByGuid removes them.
    ''' </summary>
    Private _currentRunning As List(Of (ITask, CancellationTokenSource))
    Private _timer As System.Timers.Timer
    ''' <summary>
    ''' Starts with maxConcurrency slots. A slot is taken when a task starts and given back when its
    ''' Execute call returns.
    ''' </summary>
    Private _semaphore As SemaphoreSlim

    Public Sub New(minConcurrency As Integer, maxConcurrency As Integer)
        _minConcurrency = minConcurrency
        _maxConcurrency = maxConcurrency
        _tasks = New ConcurrentQueue(Of (ITask, CancellationTokenSource))()
        _currentRunning = New List(Of (ITask, CancellationTokenSource))()
        _semaphore = New SemaphoreSlim(maxConcurrency)
        ' Ticks every 1000 ms and repeats until Shutdown stops it.
        _timer = New System.Timers.Timer(1000)
        AddHandler _timer.Elapsed, AddressOf OnTimedEvent
        _timer.AutoReset = True
        _timer.Enabled = True
        RpServer.logger.Info("[TaskManager] - Managing tasks in TaskManager...")
    End Sub

    ''' <summary>
    ''' Stopping the timer first means the next one-second interval is counted from the end of
    ''' ManageTasks rather than from the previous tick.
    ''' </summary>
    Private Sub OnTimedEvent(sender As Object, e As ElapsedEventArgs)
        _timer.Stop()
        ManageTasks()
        _timer.Start()
    End Sub

    Public Sub AddTask(task As ITask, cancellationTokenSource As CancellationTokenSource)
        SyncLock _tasks
            _tasks.Enqueue((task, cancellationTokenSource))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts at most one task per tick. A dequeued task that is not yet due, or is already
    ''' started, goes to the back of the queue, so the queue rotates. For example, with [A due
    ''' 10:05, B due 10:00] at 10:01, A is re-enqueued to give [B, A], and the next tick starts B.
    ''' </summary>
    Private Sub ManageTasks()
        Dim currentTime = DateTime.Now

        ' Start the next queued task that is due
        SyncLock _tasks
            If _tasks.Count > 0 AndAlso _semaphore.CurrentCount > 0 Then
                Dim taskPair As (ITask, CancellationTokenSource) = Nothing
                If _tasks.TryDequeue(taskPair) Then
                    Dim task As ITask = taskPair.Item1
                    If currentTime >= task.StartTime AndAlso Not task.HasStarted Then
                        ' The free count was checked under the same lock just above, and this
                        ' class calls Wait nowhere else, so this takes a slot at once.
                        _semaphore.Wait()
                        ' Marking the task started before queueing its work keeps it from being
                        ' started again if it ever reappears in the queue.
                        task.HasStarted = True
                        SyncLock _currentRunning
                            _currentRunning.Add(taskPair)
                        End SyncLock
                        ' Execution happens on a pool thread, and ExecuteTask returns the
                        ' semaphore slot when Execute returns.
                        ThreadPool.QueueUserWorkItem(AddressOf ExecuteTask, taskPair)
                    Else
                        _tasks.Enqueue(taskPair)
                    End If
                End If
            End If
        End SyncLock

        ' Monitor completions
        CleanUpFinishedTasks()

    End Sub

    ''' <summary>
    ''' Drops running entries that are Completed or Failed and whose StartTime is more than seven
    ''' days before now. For example, a Completed task started ten days ago is removed, while one
    ''' started three days ago stays. Entries in any other status are kept regardless of age, and
    ''' iterating from the end keeps indexes valid after RemoveAt.
    ''' </summary>
    Private Sub CleanUpFinishedTasks()
        Dim oneWeekAgo = DateTime.Now.AddDays(-7)

        SyncLock _currentRunning
            For i As Integer = _currentRunning.Count - 1 To 0 Step -1
                Dim task As ITask = _currentRunning(i).Item1
                If (task.Status = TaskStatus.Completed OrElse task.Status = TaskStatus.Failed) Then
                    If task.StartTime < oneWeekAgo Then
                        ' Remove the task from the _currentRunning list if it was started more than a week ago
                        RpServer.logger.Info($"[TaskManager] - Removing task older than a week for device {task.IP} taskType {task.GetType.ToString}, completed on {task.StartTime}")
                        _currentRunning.RemoveAt(i)
                    End If
                End If
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Looks for the GUID, compared case-insensitively, first in the pending queue and then in the
    ''' running list. A ConcurrentQueue cannot drop an item from its middle. So the queue is copied
    ''' to a list, the match is removed, and the queue is drained and refilled in the same order
    ''' under its lock. Only one match is removed; because the scan runs backwards, it is the one
    ''' nearest the back. Returns True if either place held it.
    ''' </summary>
    Public Function RemoveTaskByGuid(ByVal guid As String) As Boolean
        Dim found As Boolean = False

        ' Attempt to find and remove the task from the _tasks ConcurrentQueue
        SyncLock _tasks
            ' Convert _tasks to a list to manipulate and find the task by GUID
            Dim tasksList = _tasks.ToList()

            For i As Integer = tasksList.Count - 1 To 0 Step -1 ' Loop backwards for safe removal
                If tasksList(i).Item1.Guid.Equals(guid, StringComparison.OrdinalIgnoreCase) Then
                    tasksList.RemoveAt(i) ' Remove the task from the list
                    found = True
                    Exit For
                End If
            Next

            ' Refill the same ConcurrentQueue from the modified list
            If found Then
                ' Passing Nothing discards each dequeued item; the loop ends when the queue is
                ' empty.
                While _tasks.TryDequeue(Nothing)
                End While
                tasksList.ForEach(AddressOf _tasks.Enqueue)
            End If
        End SyncLock

        ' If found, no need to search _currentRunning.
        If Not found Then

            SyncLock _currentRunning
                For i As Integer = _currentRunning.Count - 1 To 0 Step -1 ' Loop backwards for safe removal
                    If _currentRunning(i).Item1.Guid.Equals(guid, StringComparison.OrdinalIgnoreCase) Then
                        ' The task's source is cancelled before the entry leaves the list, because
                        ' afterwards neither cleanup nor Shutdown can reach it.
                        _currentRunning(i).Item2.Cancel()
                        _currentRunning.RemoveAt(i) ' Remove the task from the _currentRunning list
                        found = True
                        Exit For
                    End If
                Next
            End SyncLock
        End If

        ' Log the outcome of the operation
        If found Then
            RpServer.logger.Info($"[TaskManager] - Task with GUID {guid} has been removed.")
            Return True
        Else
            RpServer.logger.Info($"[TaskManager] - No task with GUID {guid} was found.")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Serializes a snapshot of pending tasks only, since started tasks have left the queue.
    ''' Username, Password and Payload are not included in the entries.
    ''' </summary>
    Public Function ToJson() As String
        Dim taskList = New List(Of Object)()

        SyncLock _tasks
            Dim currentTasks = _tasks.ToList()

            For Each task As (ITask, CancellationTokenSource) In currentTasks
                Dim jsonTask = New With {
                    .IP = task.Item1.IP,
                    .StartTime = task.Item1.StartTime,
                    .Status = task.Item1.Status.ToString,
                    .TaskType = task.Item1.TaskType,
                    .TerminalName = task.Item1.TerminalName,
                    .DeviceType = task.Item1.DeviceType,
                    .Guid = task.Item1.Guid
                }
                taskList.Add(jsonTask)

            Next
        End SyncLock

        Return JsonConvert.SerializeObject(taskList, Formatting.Indented)
    End Function

    ''' <summary>
    ''' Builds the same per-task snapshot as ToJson, returned as anonymous objects instead of JSON
    ''' text.
    ''' </summary>
    Public Function ToList() As List(Of Object)
        Dim taskList = New List(Of Object)()

        SyncLock _tasks
            Dim currentTasks = _tasks.ToList()

            For Each task As (ITask, CancellationTokenSource) In currentTasks


                Dim jsonTask = New With {
                    .IP = task.Item1.IP,
                    .StartTime = task.Item1.StartTime,
                    .Status = task.Item1.Status.ToString,
                    .TaskType = task.Item1.TaskType,
                    .TerminalName = task.Item1.TerminalName,
                    .DeviceType = task.Item1.DeviceType,
                    .Guid = task.Item1.Guid
                }
                taskList.Add(jsonTask)

            Next
        End SyncLock

        Return taskList
    End Function


    ''' <summary>
    ''' Returning the slot in Finally frees it even when Execute throws. When Execute returns before
    ''' its work ends, as in the TcpLWSendConfig branch of XMLRestoreTask, the slot is freed at that
    ''' return.
    ''' </summary>
    Private Sub ExecuteTask(taskPair As (ITask, CancellationTokenSource))
        Try
            taskPair.Item1.Execute(Nothing)
        Finally
            _semaphore.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Stops scheduling and cancels the sources of started tasks still in the running list. Queued
    ''' tasks are left in the queue.
    ''' </summary>
    Public Sub Shutdown()
        _timer.Stop()


        For Each taskPair In _currentRunning
            taskPair.Item2.Cancel()
        Next
        RpServer.logger.Info("[TaskManager] - Shutting down TaskManager...")

    End Sub


End Class


Public Class XMLRestoreTask : Implements ITask

    Public Property IP As String Implements ITask.IP
    Public Property TaskType As String = "RemotePlayerServer.XMLRestoreTask" Implements ITask.TaskType
    Public Property Payload As String Implements ITask.Payload
    Public _status As TaskStatus
    Public Property StartTime As DateTime Implements ITask.StartTime
    Public Property HasStarted As Boolean Implements ITask.HasStarted
    Public Property URL As String Implements ITask.URL
    ''' <summary>
    ''' Token given at construction; in this class only the HTTP post observes it.
    ''' </summary>
    Private _cancellationToken As CancellationToken

    Public Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs) Implements ITask.StatusChanged

    Public Property TerminalName As String Implements ITask.TerminalName
    Public Property DeviceType As String Implements ITask.DeviceType
    Public Property Guid As String Implements ITask.Guid
    Public Property Id As Integer Implements ITask.Id
    Public Property Username As String Implements ITask.Username
    Public Property Password As String Implements ITask.Password

    Private _errorMessage As String = ""
    Public Property ErrorMessage As String Implements ITask.ErrorMessage
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            _errorMessage = value
        End Set
    End Property


    Public Sub New()
    End Sub

    ''' <summary>
    ''' oldguid lets a task keep an existing GUID; when it is Nothing, a new one is generated.
    ''' Status starts at the TaskStatus default value.
    ''' </summary>
    Public Sub New(ip As String, username As String, password As String, payload As String, startTime As DateTime, cancellationToken As CancellationToken, url As String, terminalName As String, deviceType As String, Optional oldguid As String = Nothing)
        Me.IP = ip
        Me.TerminalName = terminalName
        Me.DeviceType = deviceType
        Me.URL = url
        Me.Username = username
        Me.Password = password
        Me.Payload = payload
        Me.StartTime = startTime
        Me.HasStarted = False
        _cancellationToken = cancellationToken

        If oldguid Is Nothing Then
            Guid = System.Guid.NewGuid.ToString
        Else
            Guid = oldguid
        End If

    End Sub

    Public Sub Execute(stateInfo As Object) Implements ITask.Execute
        ' Without the DeviceMgmt licence, only a log line is written and Status stays where it
        ' was.
        If EPLicence.DeviceMgmt Then

            ' Option Compare Text makes this comparison ignore case.
            If DeviceType = "PC Windows Driver" Then

                RpServer.logger.Info($"[TaskManager] - Running XML Restore Task for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, Port 93 {IP}")
                Dim sendConfig As TcpLWSendConfig
                Try
                    ' The current Status is passed in. An XmlException from this constructor marks
                    ' the task Failed before any handler is attached.
                    sendConfig = New TcpLWSendConfig(IP, Payload, Status)
                Catch ex As Xml.XmlException
                    ErrorMessage = $"Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode {ex.Message}"
                    Status = TaskStatus.Failed
                    Exit Sub
                End Try

                ' The handler is attached to the type-level event, not to sendConfig. Status then
                ' follows what that event reports for sendConfig, until the send has ended.
                Dim onStatus As EventHandler(Of TaskStatusChangedEventArgs) = Nothing
                ' The variable is declared first so the lambda can refer to itself and detach once
                ' a Completed or Failed status arrives. The sender check ignores events raised for
                ' other TcpLWSendConfig instances.
                onStatus = Sub(s, e)
                               If s IsNot sendConfig Then Exit Sub
                               Status = e.NewStatus
                               If e.NewStatus = TaskStatus.Completed OrElse e.NewStatus = TaskStatus.Failed Then RemoveHandler TcpLWSendConfig.StatusChanged, onStatus
                           End Sub
                AddHandler TcpLWSendConfig.StatusChanged, onStatus

                ' Returns at once, and Status is updated later from the event. Meanwhile,
                ' ExecuteTask frees the semaphore slot as soon as this returns.
                Exit Sub
            End If

            ' Credentials go out as Basic authentication: Username and Password joined by a colon,
            ' ASCII-encoded, then Base64.
            Dim httpClient As New HttpClient()

            ' Set basic authentication header
            httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue(
                "Basic",
                Convert.ToBase64String(
                    System.Text.Encoding.ASCII.GetBytes(
                        $"{Username}:{Password}"
                    )
                )
            )

            RpServer.logger.Info($"[TaskManager] - Running XML Restore Task for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, url http://{IP}/{URL}")

            Status = TaskStatus.InProgress

            Try
                Dim content = New StringContent(Payload, Encoding.UTF8, "text/xml")

                ' Wait for the response to get a completion status
                Dim response = httpClient.PostAsync($"http://{IP}/{URL}", content, _cancellationToken).GetAwaiter().GetResult()

                ' Only 200 and 204 count as success. Any other code, such as 500, marks the task
                ' Failed with that code in ErrorMessage.
                If response.StatusCode = HttpStatusCode.NoContent Or response.StatusCode = HttpStatusCode.OK Then
                    Status = TaskStatus.Completed
                    RpServer.logger.Info($"[TaskManager] - Task successfully completed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}")
                Else
                    RpServer.logger.Info($"[TaskManager] - Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode {response.StatusCode}")
                    ErrorMessage = $"Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode {response.StatusCode}"
                    Status = TaskStatus.Failed
                End If
            Catch ex As OperationCanceledException
                RpServer.logger.Info($"[TaskManager] - Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode OperationCancelled Exception")
                ErrorMessage = $"Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode OperationCancelled Exception"
                Status = TaskStatus.Failed
            Catch ex As Exception
                RpServer.logger.Info($"[TaskManager] - Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode {ex.Message}")
                ErrorMessage = $"Task failed for device {TerminalName} on IP {IP.ToString}, type XMLRestoreTask, deviceType {DeviceType}, errorCode {ex.Message}"
                Status = TaskStatus.Failed
            Finally
                ' Each run creates and disposes its own client.
                httpClient.Dispose()
            End Try
        Else
            RpServer.logger.Info($"[TaskManager] - No Valid Licence found for Device Management")
        End If
    End Sub

    ''' <summary>
    ''' The setter raises StatusChanged only on a real change, so setting the same value twice
    ''' raises it once.
    ''' </summary>
    Public Property Status As TaskStatus Implements ITask.Status
        Get
            Return _status
        End Get
        Private Set(value As TaskStatus)
            If _status <> value Then
                _status = value
                RaiseEvent StatusChanged(Me, New TaskStatusChangedEventArgs(value))
            End If
        End Set
    End Property

End Class
