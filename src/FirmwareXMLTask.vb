Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading

''' <summary>
''' One firmware push to a single device: it posts an XML payload, then polls the device until the
''' device reports completion, a failure or a timeout.
''' </summary>
Public Class FirmwareXMLTask
    Implements ITask

    Public Property IP As String Implements ITask.IP
    Public Property Credentials As (User As String, Pass As String) Implements ITask.Credentials
    Public Property Payload As String

    Private _status As TaskStatus
    ''' <summary>
    ''' The setter raises StatusChanged only when the value actually changes, so assigning Failed
    ''' twice in a row notifies listeners once.
    ''' </summary>
    Public Property Status As TaskStatus Implements ITask.Status
        Get
            Return _status
        End Get
        Set(value As TaskStatus)
            If _status <> value Then
                _status = value
                RaiseEvent StatusChanged(Me, New TaskStatusChangedEventArgs(value))
            End If
        End Set
    End Property

    Public Property StartTime As Date Implements ITask.StartTime

    Public Property HasStarted As Boolean Implements ITask.HasStarted

    Public Property URL As String Implements ITask.URL

    Public Property Terminal As AxiaDeviceManagementPattern Implements ITask.Terminal

    Private _cancellationToken As CancellationToken

    Public Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs) Implements ITask.StatusChanged

    ''' <summary>
    ''' Construction only stores state: HasStarted starts False, and no request is sent until
    ''' Execute runs.
    ''' </summary>
    Public Sub New(ip As String, credentials As (User As String, Pass As String), payload As String, startTime As Date, cancellationToken As CancellationToken, url As String, terminal As AxiaDeviceManagementPattern)
        Me.IP = ip
        Me.Terminal = terminal
        Me.URL = url
        Me.Credentials = credentials
        Me.Payload = payload
        Me.StartTime = startTime
        Me.HasStarted = False
        Me._cancellationToken = cancellationToken
    End Sub

    Public Sub Execute(stateInfo As Object) Implements ITask.Execute

        Dim client As New HttpClient
        ' The Basic auth header is the ASCII bytes of "User:Pass", Base64-encoded, and is sent
        ' with both the POST and every status poll.
        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{Credentials.User}:{Credentials.Pass}")))

        Dim stopwatch As Stopwatch = Stopwatch.StartNew()

        Try


            ' This posts the payload as application/xml to the device root over plain HTTP;
            ' .Result blocks the calling thread until the reply arrives.
            Dim response As HttpResponseMessage = client.PostAsync($"http://{IP}", New StringContent(Payload, Encoding.UTF8, "application/xml"), _cancellationToken).Result

            If response.StatusCode = HttpStatusCode.OK Then

                ' Polls repeat every 5000 ms inside a five-minute window, which allows roughly 60
                ' status checks.
                While stopwatch.Elapsed < TimeSpan.FromMinutes(5)

                    If _cancellationToken.IsCancellationRequested Then
                        Status = TaskStatus.Failed
                        Exit While
                    End If

                    Dim statusResponse As HttpResponseMessage = client.GetAsync($"http://{IP}/status", _cancellationToken).Result

                    If statusResponse.IsSuccessStatusCode Then

                        Dim respStr = statusResponse.Content.ReadAsStringAsync().Result

                        ' A successful reply without "Done" in its body is not final, so the loop
                        ' sleeps and polls again.
                        If respStr.Contains("Done") Then
                            Status = TaskStatus.Completed
                            Exit While
                        End If
                    Else
                        ' Any non-success status reply ends polling at once as a failure.
                        Status = TaskStatus.Failed
                        Exit While
                    End If

                    Thread.Sleep(5000)

                End While

                ' The Failed status marks a timeout once the five-minute window has passed.
                If stopwatch.Elapsed >= TimeSpan.FromMinutes(5) Then Status = TaskStatus.Failed


            Else
                Status = TaskStatus.Failed
            End If

        Catch ex As OperationCanceledException
            ' Cancellation and every other exception both end as Failed, so no exception escapes
            ' Execute.
            Status = TaskStatus.Failed
        Catch ex As Exception
            Status = TaskStatus.Failed
        Finally
            ' Each Execute call creates and disposes its own HttpClient.
            client.Dispose()
            stopwatch.Stop()
        End Try

    End Sub

End Class
