' Gathers the server's runtime configuration and shared services in one object of public fields:
' ports, binding, licence objects, logger, database, TLS certificate data, backup and purge
' settings, login defaults, language and federated server states.
Imports System.Security.Cryptography.X509Certificates
Imports LiteDB
Imports log4net
Imports TreeksLicensingLibrary2.EasyIntegration

Public Class RemoteServerSettings
    Public ctlport As String
    Public axiabind As String
    Public webservport As Integer
    Public licencename As String
    Public site As String

    Public licence As TLLInterface
    Public debug As Boolean = False

    Public logger As ILog
    Public eplicence As Licence
    Public db As LiteDatabase
    Public usessl As Boolean
    Public sslcert As X509Certificate2 = Nothing
    Public sslcertpath As String = ""
    Public sslpassword As String = ""
    Public forcehttpsredirect As Boolean = False

    Public ws As websocket
    Public devicebackup As Boolean
    Public devicebackupfrequency As backupFreq
    Public defaultusername As String = "user"
    Public defaultpassword As String = ""
    Public allowGuestLogin As Boolean = True
    Public language As String = "en"
    Public purgeBackups As Integer = 90
    Public purgeLogs As Integer = 30
    ''' <summary>
    ''' A .NET custom date format that uses hyphens and an underscore instead of colons or slashes;
    ''' M gives the month without a leading zero.
    ''' </summary>
    Public timeformat As String = "yyyy-M-dd_HH-mm"
    Public federatedServers As New List(Of FederatedServerState)
End Class
