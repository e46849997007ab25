''' <summary>
''' Carries the status a task has just moved to, fixed at construction, for StatusChanged handlers.
''' </summary>
Public Class TaskStatusChangedEventArgs
    Inherits EventArgs

    Private _NewStatus As TaskStatus

    Public ReadOnly Property NewStatus() As TaskStatus
        Get
            Return _NewStatus
        End Get
    End Property

    Public Sub New(newStatus As TaskStatus)
        _NewStatus = newStatus
    End Sub
End Class
