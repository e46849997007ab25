''' <summary>
''' Declares the status values a task can hold, the two task kinds, and the task contract, which
''' carries target, credential and payload data along with run state, exposes a status-changed
''' event, and runs through Execute.
''' </summary>
Public Enum TaskStatus
    ''' <summary>
    ''' Each status has an explicit number, so adding or reordering members does not change an
    ''' existing value's number.
    ''' </summary>
    Waiting = 0
    InProgress = 1
    Completed = 2
    Failed = 3
    ReceivingPackage = 4
    ReadingPackage = 5
    UncompressingFiles = 6
    RemovingOldVersion = 7
    UpdatingSystem = 8
    UpdatingServices = 9
    Rebooting = 10
End Enum
Public Enum TaskType
    XmlConfigUpdate
    FirmwareUpdate
End Enum
Public Interface ITask
    Property IP As String
    Property Id As Integer
    Property Guid As String
    Property TerminalName As String
    Property DeviceType As String
    Property URL As String
    Property Username As String
    Property Password As String
    Property Payload As String
    Property StartTime As DateTime
    Property HasStarted As Boolean
    Property TaskType As String
    Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs)
    Property ErrorMessage As String
    Property Status As TaskStatus

    ''' <summary>
    ''' The single Object parameter matches the WaitCallback shape, so Execute can be passed to
    ''' ThreadPool.QueueUserWorkItem.
    ''' </summary>
    Sub Execute(stateInfo As Object)
End Interface
Public Delegate Sub WorkDelegate(ByVal WorkObject As Object)
