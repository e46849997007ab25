Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Xml
Imports log4net
Imports Newtonsoft.Json
Imports RemotePlayServer.DordaTro.RemotePlay

''' <summary>
''' The Windows service "RemotePlayServer" (see ProjectInstaller). OnStart sets up, in order of need,
''' the logger, the settings from Settings.xml, the database, the licence, the e-mail settings, the
''' Livewire client, the Windows-client listener, the websocket server, Http and the task manager.
''' </summary>
Public Class RemotePlayService
    Inherits ServiceBase

    Public db As LiteDB.LiteDatabase
    Public advd As LivewireAdvertismentClient
    ''' <summary>
    ''' Shared with advd and Http. AcceptClient adds to it and each client's Disconnected handler
    ''' removes from it, both under SyncLock clients.
    ''' </summary>
    Public clients As New List(Of TCP_Client)
    Public ws As websocket
    Public http As Http
    Public terminals As Dictionary(Of String, AxiaDeviceManagementPattern)
    ''' <summary>
    ''' Accepts Windows clients on controlPort. It is stopped in Shutdown, which makes the pending
    ''' accept in AcceptClient end with ObjectDisposedException.
    ''' </summary>
    Private _clientListener As TcpListener
    ''' <summary>Re-reads a licence that expires or is a demo, once an hour.</summary>
    Private ReadOnly _licenceCheck As New Timers.Timer(3600000)

    Public Sub New()
        ServiceName = "RemotePlayServer"
    End Sub

    Protected Overrides Sub OnStart(args As String())
        ' Run as the service, settings, database and log all live in the program's own folder.
        Start(My.Application.Info.DirectoryPath)
    End Sub

    Protected Overrides Sub OnStop()
        Shutdown()
    End Sub

    ''' <summary>
    ''' Starts everything from the Settings.xml and the database in folder (the program's own folder
    ''' when run as the service).
    ''' </summary>
    Public Sub Start(folder As String)
        logger = LogManager.GetLogger("RemotePlayServer")
        Logger4net.AddAppender(logger, Logger4net.CreateFileAppender("RemotePlayServer", IO.Path.Combine(folder, "RemotePlayServer.log")))
        Logger4net.SetLevel("RemotePlayServer", "INFO")
        ' Appenders are added in code rather than from a config file, so the repository is marked
        ' configured by hand before the logger writes anything.
        DirectCast(LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy).Configured = True
        logger.Info("[RemotePlay] - Starting RemotePlayServer " & My.Application.Info.Version.ToString)

        ' Settings come first because everything below reads them. XmlDocument.Load throws on a
        ' missing or malformed file, so the start fails here.
        settings = ReadSettings(IO.Path.Combine(folder, "Settings.xml"))
        settings.logger = logger

        ' Shared connection mode lets more than one LiteDatabase instance open the same file.
        db = New LiteDB.LiteDatabase("Filename=" & IO.Path.Combine(folder, "RemotePlayServer.db") & ";Connection=shared")
        settings.db = db
        Dim users = db.GetCollection(Of rpuser)("users")
        ' An empty users collection is seeded with an admin, so a fresh install can always be
        ' logged into.
        If users.Count = 0 Then
            users.Insert(New rpuser With {.Username = "admin", .Password = PasswordHash.Encode("admin"), .isAdmin = True})
            logger.Info("[RemotePlay] - Created the first user admin")
        End If

        EPLicence = New Licence
        ' The licence itself decides when the hourly timer runs. Each tick re-reads the features
        ' and recomputes isValid.
        AddHandler EPLicence.StartCheckTimer, Sub() _licenceCheck.Start()
        AddHandler EPLicence.DisableCheckTimer, Sub() _licenceCheck.Stop()
        AddHandler _licenceCheck.Elapsed, Sub()
                                              EPLicence.CheckLicenceFeatures()
                                              EPLicence.isValid = EPLicence.tlli.MyLicense IsNot Nothing
                                          End Sub
        EPLicence.tlli = New TreeksLicensingLibrary2.EasyIntegration.TLLInterface(license.bytInitChunk)
        EPLicence.isValid = EPLicence.tlli.MyLicense IsNot Nothing
        logger.Info("[RemotePlay] - Licence valid: " & EPLicence.isValid)

        Dim mailFile = IO.Path.Combine(folder, "EmailSettings.json")
        ' A missing file gives default settings. Null sub-objects from a partial file are filled,
        ' so later code can use Server and emailGroups without checks.
        mailsettings = If(IO.File.Exists(mailFile), JsonConvert.DeserializeObject(Of EmailSettings)(IO.File.ReadAllText(mailFile)), New EmailSettings)
        If mailsettings.Server Is Nothing Then mailsettings.Server = New EmailServerSettings
        If mailsettings.emailGroups Is Nothing Then mailsettings.emailGroups = New List(Of EmailGroup)

        advd = New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Parse(settings.axiabind), clients)

        ' controlPort must hold a number. ReadSettings leaves it as "" when the key is missing,
        ' and CInt fails on anything that isn't numeric.
        _clientListener = New TcpListener(IPAddress.Any, CInt(settings.ctlport))
        _clientListener.Start()
        ' Only one accept is pending at a time. AcceptClient starts the next one itself.
        _clientListener.BeginAcceptTcpClient(AddressOf AcceptClient, Nothing)

        ws = New websocket(5000, settings)
        ws.listen()

        ' Terminals are loaded before StartHttp because Http is built with them.
        terminals = DeviceManagement.LoadTerminals(advd)
        StartHttp(New deviceBackup(settings.devicebackup, advd, settings.devicebackupfrequency, db), New FederationManager(settings, logger))

        RpServer.taskManager = New TaskManager(1, 4)

        PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
        logger.Info("[RemotePlay] - Web server listening on port " & settings.webservport)
    End Sub

    ''' <summary>
    ''' Every field is null-checked because Start may have stopped part-way. The listeners and Http
    ''' stop before the database is disposed, so no request reaches a closed database.
    ''' </summary>
    Public Sub Shutdown()
        logger?.Info("[RemotePlay] - Stopping")
        http?.Stop()
        ws?.StopListening()
        advd?.Dispose()
        _clientListener?.Stop()
        ' ToList walks a copy, because Disconnected handlers can remove clients from the list
        ' during the loop.
        For Each c In clients.ToList
            c.Close()
        Next
        RpServer.taskManager?.Shutdown()
        _licenceCheck.Stop()
        http?.backupserver?.updatetimer.Stop()
        db?.Dispose()
        logger?.Info("[RemotePlay] - Stopped")
    End Sub

    ''' <summary>
    ''' Http with the current settings (port, certificate), its event handlers and device management's.
    ''' </summary>
    Private Sub StartHttp(backupserver As deviceBackup, federationManager As FederationManager)
        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        ' With SSL on, the configured certificate is used if it loads. Otherwise a certificate
        ' Helpers generates for localhost is used, so HTTPS still starts.
        If settings.usessl Then
            cert = Utils.TryLoadCert(settings)
            If cert Is Nothing Then cert = Helpers.GenerateCertificate("localhost")
        End If
        ' A new Http is built on each call, so every handler below is attached to the new
        ' instance. The old instance keeps its own handlers.
        http = New Http(clients, settings.site, db, settings, ws, terminals, settings.usessl, cert)
        http.advd = advd
        http.logger = logger
        http.backupserver = backupserver
        http.federationManager = federationManager
        AddHandler http.RestartServices, Sub() Http.RestartService(ServiceName, 30000)
        AddHandler http.ReloadWebService, AddressOf ReloadWebService
        ' Device management always calls the newest Http. ReloadWebService points it at the
        ' replacement.
        DeviceManagement.server = http
        AddHandler http.requestDeviceUpdate, AddressOf DeviceManagement.OnRequestDeviceUpdate
        AddHandler http.requestDeviceDownload, AddressOf DeviceManagement.OnRequestDeviceDownload
        AddHandler http.runDeviceUpdate, AddressOf backupserver.runManualUpdate
    End Sub

    ''' <summary>Starts Http again with the current settings (a new port or certificate).</summary>
    Private Sub ReloadWebService()
        ' The old server stops first so the new one can bind the port. backupserver and
        ' federationManager carry over, so their state survives a reload.
        http.Stop()
        StartHttp(http.backupserver, http.federationManager)
    End Sub

    Private Sub AcceptClient(ar As IAsyncResult)
        Dim tcp As TcpClient
        Try
            ' EndAcceptTcpClient throws ObjectDisposedException once the listener is stopped.
            ' Returning without a new BeginAccept ends the accept loop.
            tcp = _clientListener.EndAcceptTcpClient(ar)
        Catch ex As ObjectDisposedException
            Return
        End Try
        ' The next accept is started before this client is set up, so other clients aren't kept
        ' waiting.
        _clientListener.BeginAcceptTcpClient(AddressOf AcceptClient, Nothing)
        Dim client As New TCP_Client(tcp)
        AddHandler client.Disconnected, Sub(c)
                                            SyncLock clients
                                                clients.Remove(c)
                                            End SyncLock
                                        End Sub
        SyncLock clients
            clients.Add(client)
        End SyncLock
        logger.Info("[RemotePlay] - Windows client connected from " & client.clientaddress)
        ' The new client is handed to the Livewire client right after it joins the list.
        advd.SendClientUpdate(client)
    End Sub

    ''' <summary>
    ''' The /configuration/globalSettings keys Http.SaveSettings writes, and the federated servers in
    ''' /configuration/remoteServers; a missing key keeps the RemoteServerSettings default.
    ''' </summary>
    Public Shared Function ReadSettings(file As String) As RemoteServerSettings
        Dim doc As New XmlDocument
        doc.Load(file)
        Dim s As New RemoteServerSettings
        ' A default is turned into a string and then converted back like a read value. For
        ' example, a missing useSSL gives CStr(False) = "False", and CBool turns that into False.
        ' A missing deviceBackupFrequency gives "3", read as monthly.
        Dim read = Function(name As String, current As Object) As String
                       Dim node = doc.SelectSingleNode("/configuration/globalSettings/" & name)
                       Return If(node Is Nothing, CStr(current), node.InnerText)
                   End Function
        s.webservport = CInt(read("webPort", 80))
        s.axiabind = read("axiaBindAddress", "127.0.0.1")
        s.site = read("siteName", "")
        s.ctlport = read("controlPort", "")
        s.usessl = CBool(read("useSSL", False))
        s.sslcertpath = read("sslCertPath", s.sslcertpath)
        s.sslpassword = read("sslCertPass", s.sslpassword)
        s.devicebackup = CBool(read("deviceBackup", False))
        s.devicebackupfrequency = CInt(read("deviceBackupFrequency", CInt(backupFreq.monthly)))
        s.defaultusername = read("defaultDeviceUsername", s.defaultusername)
        s.defaultpassword = read("defaultDevicePassword", s.defaultpassword)
        s.allowGuestLogin = CBool(read("allowGuestLogin", s.allowGuestLogin))
        s.purgeBackups = CInt(read("purgeBackups", s.purgeBackups))
        s.purgeLogs = CInt(read("purgeLogs", s.purgeLogs))
        s.language = read("language", s.language)
        ' Each server element must have all six children. If one is missing, node(name) is Nothing
        ' and reading its InnerText throws, which fails the whole read.
        For Each node As XmlNode In doc.SelectNodes("/configuration/remoteServers/server")
            s.federatedServers.Add(New FederatedServerState With {.Server = New FederatedServer With {
                ._guid = node("guid").InnerText, .Name = node("name").InnerText, .Url = node("url").InnerText,
                .ClientId = node("clientId").InnerText, .Secret = node("secret").InnerText, .Enabled = CBool(node("enabled").InnerText)}})
        Next
        Return s
    End Function
End Class
