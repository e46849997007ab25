' Shared utilities for device backups and mail: finding and pruning backup XML, creating
' timestamped backup folders and writing configs into them, making a self-signed certificate, and
' sending a test email through MailKit with protocol logging. RpServer supplies the logger and
' time format, and mailsettings supplies the SMTP settings. Backup writing expects the folder from
' createNewDirectory, which returns Nothing on failure. Option Compare Text makes the = operator
' on strings case-insensitive here.
Option Compare Text

Imports LiteDB
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class Helpers

    Public Shared Function IsValidEmail(email As String) As Boolean
        Dim pattern As String = "^[a-zA-Z0-9.!#$%&'*+/=?^_`{|}~-]+@[a-zA-Z0-9](?:[a-zA-Z0-9-]{0,61}[a-zA-Z0-9])?(?:\.[a-zA-Z0-9](?:[a-zA-Z0-9-]{0,61}[a-zA-Z0-9])?)*$"
        Dim regex As New Regex(pattern)
        Return regex.IsMatch(email)
    End Function
    ''' <summary>
    ''' Self-signed via BouncyCastle: a 2048-bit RSA key, issuer and subject both CN=host, valid one
    ''' year from now, signed SHA-256 with RSA. The pair goes through an in-memory PKCS#12 store
    ''' under a one-time GUID password, so the returned certificate carries its private key, marked
    ''' exportable.
    ''' </summary>
    Public Shared Function GenerateCertificate(Optional host As String = "locahost") As X509Certificate2
        ' Mono has no CertificateRequest, so the key pair and the certificate come from BouncyCastle.
        Dim keyGenerator As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        keyGenerator.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 2048))
        Dim keyPair = keyGenerator.GenerateKeyPair()
        Dim certificateGenerator As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        Dim subject As New Org.BouncyCastle.Asn1.X509.X509Name("CN=" & host)

        Dim startDate As DateTimeOffset = DateTimeOffset.Now
        Dim endDate As DateTimeOffset = startDate.AddYears(1)

        ' The current tick count's bytes are read as a positive integer (sign 1), so certificates
        ' made in the same tick share a serial.
        Dim serialNumber As Byte() = BitConverter.GetBytes(DateTime.Now.Ticks)
        certificateGenerator.SetSerialNumber(New Org.BouncyCastle.Math.BigInteger(1, serialNumber))
        certificateGenerator.SetIssuerDN(subject)
        certificateGenerator.SetSubjectDN(subject)
        certificateGenerator.SetNotBefore(startDate.UtcDateTime)
        certificateGenerator.SetNotAfter(endDate.UtcDateTime)
        certificateGenerator.SetPublicKey(keyPair.Public)
        Dim signed = certificateGenerator.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", keyPair.Private))
        Dim store = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build()
        store.SetKeyEntry(host, New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(keyPair.Private), {New Org.BouncyCastle.Pkcs.X509CertificateEntry(signed)})
        Dim pfxPassword = Guid.NewGuid.ToString
        Using pfx As New System.IO.MemoryStream()
            store.Save(pfx, pfxPassword.ToCharArray, New Org.BouncyCastle.Security.SecureRandom())
            Return New X509Certificate2(pfx.ToArray, pfxPassword, X509KeyStorageFlags.Exportable)
        End Using
    End Function

    ''' <summary>
    ''' Depth-first walk with an explicit stack instead of recursion; results are unsorted, and a
    ''' file matching two filters appears twice.
    ''' </summary>
    Public Shared Function SearchForFiles(RootFolder As String, FileFilter As String()) As List(Of String)

        Dim files As New List(Of String)
        Dim dirs As New Stack(Of String)

        dirs.Push(RootFolder)

        While (dirs.Count > 0)

            Dim currentDir As String = dirs.Pop()

            Try

                ' If listing fails, for example on access denied, the rest of this directory is
                ' skipped, but subdirectories already pushed stay queued.
                Dim subDirs As String() = System.IO.Directory.GetDirectories(currentDir)

                For Each str As String In subDirs

                    dirs.Push(str)

                Next

                For Each Filter As String In FileFilter
                    ' Filters arrive URL-encoded, so "%2A.xml" becomes "*.xml".
                    Filter = WebUtility.UrlDecode(Filter)
                    files.AddRange(System.IO.Directory.GetFiles(currentDir, Filter))
                Next

            Catch ex As Exception

                'Do nothing

            End Try

        End While

        Return files

    End Function

    Public Shared Function SearchFiles(_directory As String, ipAddress As String) As List(Of FileDetails)
        Dim fileList As New List(Of FileDetails)
        If System.IO.Directory.Exists(_directory) Then
            For Each subDirectory In System.IO.Directory.GetDirectories(_directory)
                For Each xmlFile In System.IO.Directory.GetFiles(subDirectory, "*.xml")
                    If ipAddress = "*.xml" OrElse System.IO.Path.GetFileName(xmlFile).Contains(ipAddress) Then
                        Dim fi As New System.IO.FileInfo(xmlFile)
                        fileList.Add(New FileDetails With {
                                     .Name = fi.Name,
                                     .DateModified = fi.LastWriteTime,
                                     .FullPath = fi.FullName,
                                     .IPAddress = ipAddress
                                })
                    End If
                Next
            Next
        End If

        Return fileList
    End Function

    ''' <summary>
    ''' Matches on the element name alone, unlike ProcessNodes, which prefers a description
    ''' attribute.
    ''' </summary>
    Public Shared Function ShouldKeep(node As XmlNode, keepList As List(Of String)) As Boolean
        Return keepList.Contains(node.Name)
    End Function
    Public Shared Sub SendDeviceConfig(db As LiteDatabase, ip As String, xml As String, url As String)

    End Sub

    ''' <summary>
    ''' Prunes in place: a child is identified by its description attribute if present, else its
    ''' name ("#text" for text nodes), and is kept with its whole subtree when listed or under a
    ''' kept ancestor; otherwise its subtree is removed.
    ''' </summary>
    Public Shared Sub ProcessNodes(ByVal parentNode As XmlNode, ByVal keepList As List(Of String), Optional ByVal keepAll As Boolean = False)
        Dim i As Integer = 0
        While i < parentNode.ChildNodes.Count
            Dim node = parentNode.ChildNodes(i)
            Dim nodeIdentifier As String = If(node.Attributes IsNot Nothing AndAlso node.Attributes("description") IsNot Nothing,
                                            node.Attributes("description").Value, node.Name)

            ' The index advances only on a keep, because RemoveChild shifts later siblings down:
            ' with children A, B, C and keepList {C}, A and then B are removed at index 0, C is
            ' kept and i becomes 1.
            If keepAll OrElse keepList.Contains(nodeIdentifier) Then
                ProcessNodes(node, keepList, True)
                i += 1
            Else
                parentNode.RemoveChild(node)
            End If
        End While
    End Sub

    ''' <summary>
    ''' The folder under deviceBackups is named by the current time in the configured format; an
    ''' existing one, as for two calls within one time unit, is reused. On failure a message box
    ''' shows the error and Nothing is returned.
    ''' </summary>
    Friend Shared Function createNewDirectory() As String
        Dim newDirectory = My.Application.Info.DirectoryPath & "\deviceBackups\" & DateTime.Now.ToString(RpServer.settings.timeformat)
        Dim di As New System.IO.DirectoryInfo(newDirectory)
        Try
            If Not di.Exists Then
                RpServer.logger.Info($"[DeviceBackup] - Create new backup directory - {di.FullName}")
                di.Create()
                Return di.FullName
            Else
                Return newDirectory
            End If
        Catch ex As Exception
            MsgBox(String.Format("[DeviceBackup] - Create new backup directory failed: {0}", ex.ToString))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends each url element's text to the caller's list without removing duplicates; a missing
    ''' or malformed backupurls.xml throws to the caller.
    ''' </summary>
    Friend Shared Sub AddBackupsToURLS(ByRef URLS As List(Of String))
        Dim xmlDoc As New XmlDocument()

        RpServer.logger.Info("[DeviceBackup] - Loading Backup Urls from backurls.xml")
        xmlDoc.Load(My.Application.Info.DirectoryPath & "\backupurls.xml")

        Dim nodes As XmlNodeList = xmlDoc.SelectNodes("/urls/url")

        If nodes IsNot Nothing Then
            For i As Integer = 0 To nodes.Count - 1
                URLS.Add(nodes(i).InnerText)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parsing comes first, so malformed XML fails before a file is created. The minute-resolution
    ''' name means a second backup of one device in the same minute replaces the first. Failures are
    ''' logged and return False.
    ''' </summary>
    Friend Shared Function writeXML(newDirectory As String, xml As String, deviceType As String, ip As String, terminalName As String) As Boolean
        RpServer.logger.Info($"[TaskManager] - Writing XML for IP: {ip} on Device {terminalName}, type ConfigBackupTask, deviceType {deviceType}")
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(xml)

            Dim settings As New XmlWriterSettings With {
                    .Indent = True
                }
            Dim xmlWriter As XmlWriter = XmlWriter.Create($"{newDirectory}\{DateTime.Now.ToString("yyyy-M-dd_HH-mm")} [{deviceType}] {ip}.xml", settings)
            xmlDoc.Save(xmlWriter)
            xmlWriter.Close()
            xmlDoc = Nothing
            Return True
        Catch ex As Exception
            RpServer.logger.Error($"[TaskManager] - Failed Writing XML for IP: {ip} on Device {terminalName}, type ConfigBackupTask, deviceType {deviceType}, Error: {ex.ToString}")
            Return False
        End Try
    End Function

    Public Shared Function TestEmail(Optional subject As String = "Test Email from Remote Play", Optional body As String = "Test Email from Remote Play") As String

        Dim addresses As New List(Of String)
        Dim delimiters = {","c, ";"c, " "c}
        ' Recipients are split on comma, semicolon and space, empty pieces dropped and each
        ' trimmed; one invalid address returns its error text before any connection.
        For Each address In mailsettings.Server.mailTo.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
            If IsValidEmail(address.Trim) Then
                addresses.Add(address.Trim)
            Else
                RpServer.logger.Error("[RemotePlay] - Email - Invalid email format: " + address)
                Return "[RemotePlay] - Email - Invalid email format: " + address
            End If
        Next

        Dim email As New EmailMessage(mailsettings.Server.server, mailsettings.Server.port, addresses, mailsettings.Server.mailFrom, body, subject)


        Dim smtp As New MailKit.Net.Smtp.SmtpClient(New Log4NetProtocolLogger(RemotePlayServer.logger))
        Try
            ' Val reads the leading number of the port text, so "587" gives 587 and an empty
            ' string 0; Auto lets MailKit choose SSL or STARTTLS.
            smtp.Connect(email.server, CInt(Val(email.port)), SecureSocketOptions.Auto)
            If mailsettings.Server.auth Then smtp.Authenticate(mailsettings.Server.user, mailsettings.Server.pass)
            smtp.Send(email.msg)
            smtp.Disconnect(True)

        Catch ex As Exception
            RpServer.logger.Error("[RemotePlay] - SMTP Error: " + ex.ToString)
            Return ex.ToString
        Finally
            smtp.Dispose()
        End Try
        RpServer.logger.Info("[RemotePlay] - Email Sent Successfully")
        Return "Email Sent Successfully"

    End Function

    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificates.X509Certificate, ByVal chain As X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Ensures the SessionID index on each call, then returns the first exact match, or Nothing.
    ''' </summary>
    Public Shared Function getTokenBySessionID(db As LiteDatabase, sessionID As String) As RPCookie
        Dim col = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.SessionID)
        Dim qry = col.Find(Function(x) x.SessionID.Equals(sessionID), 0, Integer.MaxValue)
        If Not qry Is Nothing And qry.Count > 0 Then
            Return qry(0)
        Else
            Return Nothing
        End If
    End Function
End Class
