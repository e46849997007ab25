Imports System.ServiceProcess

''' <summary>
''' The objects the whole program shares, set up by RemotePlayService.OnStart.
''' </summary>
Public Module RpServer
    Public settings As RemoteServerSettings
    Public logger As log4net.ILog
    Public EPLicence As Licence
    Public mailsettings As EmailSettings
    Public taskManager As TaskManager

    Sub Main()
        ServiceBase.Run(New ServiceBase() {New RemotePlayService()})
    End Sub
End Module
