Imports System.ServiceProcess

''' <summary>
''' The Windows service "RemotePlayServer" (see ProjectInstaller).
''' </summary>
Public Class RemotePlayService
    Inherits ServiceBase

    Public Sub New()
        ServiceName = "RemotePlayServer"
        CanStop = True
    End Sub

    Protected Overrides Sub OnStart(args As String())
    End Sub

    Protected Overrides Sub OnStop()
    End Sub
End Class
