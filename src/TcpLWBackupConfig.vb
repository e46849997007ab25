''' <summary>
''' The TcpLW backup of a PC driver's configuration, reporting its outcome: SuccessfulBackup once the
''' XML file is written, Failed when the connection ends before that. FailedConnect comes from TcpLW.
''' </summary>
Public Class TcpLWBackupConfig
    Inherits TcpLW

    Public Event SuccessfulBackup As EventHandler
    Public Event Failed As EventHandler
    Private _saved As Boolean = False

    ''' <summary>
    ''' The device type goes into the file name; a fresh id tells this backup's FileUpdate apart
    ''' from those of other TcpLW instances.
    ''' </summary>
    Public Sub New(ip As String, directory As String, deviceType As String, terminalName As String)
        MyBase.New(ip, directory, deviceType, terminalName, System.Guid.NewGuid.ToString)
        AddHandler TcpLW.FileUpdate, AddressOf OnFileUpdate
        AddHandler Disconnected, AddressOf OnDisconnected
    End Sub

    Private Sub OnFileUpdate(file As String, id As String)
        If id <> hwid Then Return
        _saved = True
        RemoveHandler TcpLW.FileUpdate, AddressOf OnFileUpdate
        RaiseEvent SuccessfulBackup(Me, EventArgs.Empty)
    End Sub

    Private Sub OnDisconnected(sender As Object, e As EventArgs)
        RemoveHandler TcpLW.FileUpdate, AddressOf OnFileUpdate
        If Not _saved Then RaiseEvent Failed(Me, EventArgs.Empty)
    End Sub
End Class
