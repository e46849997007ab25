' Builds the JSON strings served by the HTTP layer, along with a few helpers for audio listeners
' and directory login. Inventory builders walk shared state: NAudio input devices, the Livewire
' terminals in advd, the terminals management dictionary, settings, the LiteDB database, and the
' LameList and RPProList client lists. Source-name helpers map a multicast address back to a
' terminal's source. Failures are mostly swallowed: most builders return an empty string, the
' settings builder returns an error object, and the licence builder falls back to "Not License".
' Option Compare Text makes every VB `=` string comparison here case-insensitive; .NET methods
' such as Contains are not affected.
Option Compare Text

Imports System.IO
Imports System.Net.Sockets
Imports System.Net
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports LiteDB
Imports System.Web.HttpUtility
Imports System.Xml
Imports NAudio.Wave
Imports CCUtilities
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports NAudio.Wave.SampleProviders
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Data.Common
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.CodeDom
Imports System.Threading.Thread
Imports System.Management


Namespace DordaTro.RemotePlay
Partial Public Class Http

    ''' <summary>
    ''' Lists local capture devices as one pseudo-device named "Local Sources" at 127.0.0.1. The
    ''' result is wrapped in the list envelope with a fresh random _guid on every call and the fixed
    ''' Id 255.
    ''' </summary>
    Private Function buildJsonArray_soundcard(Optional auth As Boolean = False) As String
        Dim jarray As New JArray()

        Try
            Dim sources As New JArray()
            Dim soundcard As WaveInCapabilities

            ' Starting at -1 includes the Windows wave mapper (default input) ahead of the
            ' numbered devices. With DeviceCount = 2 the loop reads devices -1, 0 and 1 and emits
            ' three sources.
            For InputDeviceNumber As Integer = -1 To WaveIn.DeviceCount - 1
                soundcard = WaveIn.GetCapabilities(InputDeviceNumber)
                sources.Add(New JObject(
                    New JProperty("name", soundcard.ProductName),
                    New JProperty("sourcenumber", InputDeviceNumber),
                    New JProperty("sourcetype", "soundcard"),
                    New JProperty("sourcelocked", False),
                    New JProperty("mcastnumber", "")
                ))
            Next

            ' All sound cards go into a single device entry, so jarray always holds exactly one
            ' element on success.
            jarray.Add(New JObject(
                New JProperty("name", "Local Sources"),
                New JProperty("ip", "127.0.0.1"),
                New JProperty("sources", sources)
            ))

            ' TreeList holds the sources array as a JSON string, not as nested JSON, so clients
            ' must parse it a second time.
            ' Every failure returns an empty string instead of JSON, so callers must check for it
            ' before parsing.
            Return (New JObject(
                     New JProperty("_guid", Guid.NewGuid().ToString()),
                        New JProperty("Id", 255),
                        New JProperty("AllowedUsers", ""),
                     New JProperty("ListName", "Local Sources"),
                     New JProperty("TreeList", jarray.ToString()))).ToString()
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Emits one device per Livewire terminal with its multicast sources, in the dictionary's
    ''' enumeration order. The result is returned directly as {"devices":[...]} rather than in the
    ''' TreeList envelope used for sound cards.
    ''' </summary>
    Private Function buildJsonArray_deviceadvdsrc(Optional auth As Boolean = False) As String
        Dim jarray As New JArray()
        Try
            Dim advd_group_Id As Integer = 0
            Dim device_Id As Integer = 0
            For Each TE As KeyValuePair(Of Integer, LivewireTerminal) In advd.Terminals
                Dim sources As New JArray
                For Each src As KeyValuePair(Of System.Net.IPAddress, LivewireSource) In TE.Value.Sources
                    ' sourcelocked is always False when auth is True and otherwise copies the
                    ' source's locked flag. mcastnumber is the raw address, while sourcenumber is
                    ' derived from that same address string.
                    sources.Add(New JObject(
                    New JProperty("name", src.Value.name),
                    New JProperty("sourcenumber", Utils.get_livewirenumber(src.Value.sourceaddress.ToString())),
                    New JProperty("sourcetype", src.Value.fast),
                    New JProperty("sourcelocked", Not auth AndAlso src.Value.locked),
                    New JProperty("mcastnumber", src.Value.sourceaddress.ToString())
                    ))
                Next
                jarray.Add(New JObject(
                    New JProperty("name", TE.Value.TerminalName),
                    New JProperty("ip", TE.Value.IpAddress.ToString),
                    New JProperty("sources", sources)
                ))

            Next
            Return New JObject(
                     New JProperty("devices", jarray)).ToString()
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Lists every terminal by name and IP. The selectedBank and firmware fields are added only
    ''' when the terminals dictionary has an entry keyed by that IP's string form, so devices
    ''' without management data carry just name and ip.
    ''' </summary>
    Private Function buildJsonArray_devices(Optional auth As Boolean = False) As String
        Dim jarray As New JArray()
        Try
            For Each TE As KeyValuePair(Of Integer, LivewireTerminal) In advd.Terminals
                ' Create base JObject for device
                Dim deviceObj As New JObject From {
        New JProperty("name", TE.Value.TerminalName),
        New JProperty("ip", TE.Value.IpAddress.ToString)
    }

                ' Check if terminals dictionary has entry for this device IP
                Dim ip As String = TE.Value.IpAddress.ToString()

                ' terminals may be Nothing, which is checked before the key lookup so that
                ' unmanaged devices are still listed.
                If terminals IsNot Nothing AndAlso terminals.ContainsKey(ip) Then
                    ' Add device management properties
                    Dim deviceMgmt As AxiaDeviceManagementPattern = terminals(ip)

                    ' Add selectedBank
                    deviceObj.Add("selectedBank", deviceMgmt.SelectedBank)

                    ' Add firmware list
                    If deviceMgmt.Firmware IsNot Nothing AndAlso deviceMgmt.Firmware.Count > 0 Then
                        ' Each bank becomes one object. The date format treats T and Z as literal
                        ' characters, so the stored value is written as-is with no time-zone
                        ' conversion, and a date equal to Nothing is written as "".
                        Dim firmwareArray As New JArray()
                        For Each fbank As FirmwareBank In deviceMgmt.Firmware
                            firmwareArray.Add(New JObject From {
                    New JProperty("bank", fbank.Bank),
                    New JProperty("version", fbank.Version),
                    New JProperty("date", If(fbank.Date <> Nothing, fbank.Date.ToString("yyyy-MM-ddTHH:mm:ssZ"), "")),
                    New JProperty("isSelected", fbank.IsSelected)
                })
                        Next
                        deviceObj.Add("firmware", firmwareArray)
                    Else
                        ' A null or empty firmware list still yields an empty array, so clients
                        ' can rely on the key whenever selectedBank is present.
                        deviceObj.Add("firmware", New JArray())
                    End If
                End If

                ' Add device to array
                jarray.Add(deviceObj)
            Next

            Return (New JObject From {
    New JProperty("devices", jarray)
}).ToString()
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Collects server configuration into {"settings":[{...}]}. Several members (sslCerts,
    ''' devicebackup, emailSettings, licence) are themselves serialized JSON strings that clients
    ''' must parse again, while address is a real nested array.
    ''' </summary>
    Private Function buildJsonArray_serversettings(Optional ccextend As ExtendedCookie = Nothing) As String
        Dim jarray As New JArray()
        Try

            ' Only IPv6 link-local addresses are dropped, so global IPv6 addresses appear
            ' alongside IPv4 ones.
            Dim ipv4Addresses = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName()) _
                    .Where(Function(ip) Not ip.IsIPv6LinkLocal)
            Dim ipListArray As New JArray(
                            ipv4Addresses.Select(Function(ip) New JObject(
                                                        New JProperty("address", ip.ToString()),
                                                        New JProperty("selected", If(settings.axiabind = ip.ToString(), "1", "0"))
                              ))
            )
            ' EnsureIndex with False creates a non-unique index on Filename if it is not already
            ' present; it runs on every call.
            Dim certs As LiteDB.LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
            certs.EnsureIndex(Function(x) x.Filename, False)

            Dim Allcerts As IEnumerable(Of sslcertificates) = certs.FindAll()
            jarray.Add(New JObject(
                    New JProperty("serverport", settings.webservport),
                    New JProperty("sslCerts", JsonConvert.SerializeObject(Allcerts, Newtonsoft.Json.Formatting.Indented)),
                    New JProperty("axiabind", settings.axiabind),
                    New JProperty("controlport", settings.ctlport),
                    New JProperty("defaultpassword", settings.defaultpassword),
                    New JProperty("defaultusername", settings.defaultusername),
                    New JProperty("address", ipListArray),
                    New JProperty("purgeBackups", settings.purgeBackups),
                    New JProperty("purgeLogs", settings.purgeLogs),
                    New JProperty("sitename", settings.site),
                     New JProperty("version", My.Application.Info.Version.ToString()),
                    New JProperty("devicebackup", JsonConvert.SerializeObject(backupserver)),
                     New JProperty("emailSettings", JsonConvert.SerializeObject(mailsettings)),
                      New JProperty("licence", JsonConvert.SerializeObject(EPLicence.tlli.MyLicense)),
                       New JProperty("clientKeys", GetClientKeys(ccextend)),
                       New JProperty("allowGuestLogin", settings.allowGuestLogin),
                    New JProperty("language", settings.language)
            ))

            Return (New JObject(
                        New JProperty("settings", jarray))).ToString()
        Catch ex As Exception
            ' Unlike the other builders, a failure here yields a JSON error object instead of an
            ' empty string.
            Return (New JObject(
                       New JProperty("error", "An error occurred"))).ToString()
        End Try
    End Function


    ''' <summary>
    ''' Merges three kinds of listeners into {"settings":[{"clients":[...]}]}, tagged by type:
    ''' "opus" for WebSocket sessions, "mp3" for LAME listeners and "Win" for TCP clients. Any
    ''' exception is logged at debug level and an empty string is returned.
    ''' </summary>
    Private Function buildJsonArray_connectedClient() As String
        Dim jarray As New JArray()

        Try


            Dim clientsList As New JArray()
            ' Sessions come from GetWebsocketSessions plus those registered on the /api/stream
            ' service, and both sets are reported together.
            Dim sessions As IEnumerable(Of WebSocketSharp.Server.IWebSocketSession) = GetWebsocketSessions().Concat(httpsv.WebSocketServices("/api/stream").Sessions.Sessions)
            For idx As Integer = 0 To sessions.Count() - 1
                ' Each session is treated as an rpsocket. The user name comes from rp.user when it
                ' is set, otherwise from the cookie user.
                Dim rp As rpsocket = TryCast(sessions.ElementAtOrDefault(idx), rpsocket)
                clientsList.Add(New JObject(
                 New JProperty("sourcename", currentsourcenamefrommulticast(rp.currentsource)),
                New JProperty("source", rp.currentsource),
                New JProperty("user", If(rp.user Is Nothing, rp.cuser.cookie.Username, rp.user.Username)),
                    New JProperty("guid", rp._guid),
                    New JProperty("sessionid", rp.sessionid),
                    New JProperty("ip", rp.EndPoint),
                       New JProperty("type", "opus")
                ))

            Next

            ' MP3 listeners report an empty ip, and their user field is a JSON-serialized string
            ' of rpuser rather than a plain name.
            For Each l As Mp3Listener In LameList
                clientsList.Add(New JObject(
                 New JProperty("sourcename", currentsourcenamefrommulticast(l.currentsource)),
                New JProperty("source", l.currentsource),
                New JProperty("user", JsonConvert.SerializeObject(l.rpuser)),
                    New JProperty("guid", l.guid),
                    New JProperty("sessionid", l.sessionid),
                     New JProperty("ip", ""),
                        New JProperty("type", "mp3")
                                          ))
            Next

            ' TCP clients report their client address as user, use the name already stored on the
            ' client, and have no sessionid or ip fields.
            For Each RP As CCUtilities.TCP_Client In RPProList
                clientsList.Add(New JObject(
                New JProperty("sourcename", RP.currentsourcename),
                New JProperty("source", RP.currentsource),
                New JProperty("user", RP.clientaddress),
                   New JProperty("guid", RP._guid),
                        New JProperty("type", "Win")
                    ))
            Next


            jarray.Add(New JObject(New JProperty("clients", clientsList)))
            Return (New JObject(
                       New JProperty("settings", jarray))).ToString()
        Catch ex As Exception
            logger.Debug(ex.ToString)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Returns the name, number and owning device for a multicast address. The first terminal
    ''' holding a matching source wins, and within it the first matching source. If an inner lookup
    ''' throws, the search moves on to the next terminal.
    ''' </summary>
    Private Function buildJsonArray_currentsource(source As String, Optional sourcename As String = "") As String
        Try
            For Each TR As KeyValuePair(Of Integer, LivewireTerminal) In advd._Terminals
                If TR.Value.Sources.Any(Function(src) src.Value.sourceaddress.ToString() = source) Then
                    Try
                        Return New JObject(
               New JProperty("name", TR.Value.Sources.Where(Function(src) src.Value.sourceaddress.ToString() = source).ToArray()(0).Value.name),
                   New JProperty("sourcenumber", Utils.get_livewirenumber(TR.Value.Sources.Where(Function(src) src.Value.sourceaddress.ToString() = source).ToArray()(0).Value.sourceaddress.ToString())),
               New JProperty("device", TR.Value.TerminalName),
               New JProperty("deviceip", TR.Value.IpAddress.ToString)
           ).ToString()
                    Catch ex As Exception

                    End Try
                End If

            Next
            Return New JObject(
              New JProperty("name", sourcename),
                  New JProperty("sourcenumber", source),
              New JProperty("device", " "),
               New JProperty("deviceip", " ")
          ).ToString()
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the name of the first source whose address string equals source, comparing
    ''' case-insensitively, or "Unknown" when nothing matches or the lookup throws.
    ''' </summary>
    Private Function currentsourcename(source As String) As String
        Try
            For Each TR As KeyValuePair(Of Integer, LivewireTerminal) In advd._Terminals
                If TR.Value.Sources.Any(Function(src) src.Value.sourceaddress.ToString() = source) Then
                    Try
                        Return TR.Value.Sources.Where(Function(src) src.Value.sourceaddress.ToString() = source).ToArray()(0).Value.name
                    Catch ex As Exception

                    End Try
                End If

            Next
        Catch ex As Exception

        End Try
        Return "Unknown"
    End Function


    ''' <summary>
    ''' Same lookup as currentsourcename. The connected-client list uses it to label each opus and
    ''' mp3 stream.
    ''' </summary>
    Private Function currentsourcenamefrommulticast(source As String) As String
        Try
            For Each TR As KeyValuePair(Of Integer, LivewireTerminal) In advd._Terminals
                If TR.Value.Sources.Any(Function(src) src.Value.sourceaddress.ToString() = source) Then
                    Try
                        Return TR.Value.Sources.Where(Function(src) src.Value.sourceaddress.ToString() = source).ToArray()(0).Value.name
                    Catch ex As Exception

                    End Try
                End If

            Next
        Catch ex As Exception

        End Try
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Reports the licence owner name only when EPLicence.isValid. An invalid licence and any
    ''' exception both produce {"name":"Not License"}.
    ''' </summary>
    Private Function buildJsonArray_licence() As String
        Try

            If EPLicence.isValid Then
                Dim _return As String = (New JObject(
                          New JProperty("name", EPLicence.tlli.MyLicense.OwnerName)
                      )).ToString()
                Return _return
            Else
                Dim _return As String = (New JObject(
                          New JProperty("name", "Not License")
                      )).ToString()
                Return _return
            End If

        Catch ex As Exception
            Dim _return As String = (New JObject(
                     New JProperty("name", "Not License")
                 )).ToString()
            Return _return
        End Try

    End Function

    ''' <summary>
    ''' Forwards the buffer and size unchanged to every OnData subscriber, synchronously on the
    ''' caller's thread.
    ''' </summary>
    Sub BroadcastData(ByVal data() As Byte, sz As Integer)
        RaiseEvent OnData(data, sz)
    End Sub
    ''' <summary>
    ''' Applies the quality to every MP3 listener whose guid matches, compared case-insensitively. A
    ''' guid with no match does nothing.
    ''' </summary>
    Public Sub UpdateEncoderQuality(ByVal quality As Integer, ByVal guid As String)
        For Each enc As Mp3Listener In LameList
            If (enc.guid = guid) Then
                enc.UpdateEncoderQuality(quality)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The quality argument is passed on as the bitrate to each listener whose guid matches.
    ''' </summary>
    Public Sub UpdateEncoderBitrate(ByVal quality As Integer, ByVal guid As String)
        For Each enc As Mp3Listener In LameList
            If (enc.guid = guid) Then
                enc.UpdateEncoderBitrate(quality)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches each network adapter's DNS suffix search list through WMI and returns the first
    ''' suffix containing domain. Contains is case-sensitive even under Option Compare Text. For
    ''' example, domain "corp" with suffixes {"eu.corp.local"} returns "eu.corp.local", and no match
    ''' returns "".
    ''' </summary>
    Public Function GetFQDN(ByVal domain As String) As String
        logger.Info("Attempting to retrieve FQDN...")

        Dim mc As New ManagementObjectSearcher("SELECT ServiceName,DNSDomainSuffixSearchOrder FROM Win32_NetworkAdapterConfiguration")
        Dim nics = mc.Get()
        For Each nic As ManagementObject In nics
            ' Adapters without a suffix list are skipped, whether the property or its value is
            ' missing.
            If nic.Properties("DNSDomainSuffixSearchOrder") Is Nothing Then Continue For
            Dim domains = nic.Properties("DNSDomainSuffixSearchOrder")
            If domains.Value Is Nothing Then Continue For
            Console.WriteLine(nic("ServiceName"))
            For Each str As String In TryCast(domains.Value, String())
                ' Check if the domain contains the specified domain string
                If str.Contains(domain) Then
                    ' Default to the first matching domain
                    logger.Info($"Found matching domain: {str}")
                    Return str
                End If
            Next
        Next

        logger.Warn("No matching domain found, returning empty string.")
        Return ""
    End Function

    ' Function to authenticate user against Active Directory
    Public Function AuthenticateAdGroup(ByVal path As String, ByVal user As String, ByVal pass As String) As DirectorySearcher
        ' Login succeeds only if binding with the given credentials and finding the user's
        ' samAccountName both work. Bad credentials surface as an exception from FindOne and yield
        ' Nothing. On success the configured searcher is returned, not the SearchResult, so
        ' callers must run it again to read displayName.
        Try
            logger.Info("Attempting AD group " & user & " authentication...")
            ' The LDAP host is the DNS suffix that GetFQDN matches against path.
            Dim LdapConn As String = GetFQDN(path)

            ' Create a new DirectoryEntry object
            Dim entry = New DirectoryEntry("LDAP://" & LdapConn, user, pass, AuthenticationTypes.Secure)
            entry.AuthenticationType = AuthenticationTypes.Secure

            ' Create a DirectorySearcher object
            Dim mySearcher = New DirectorySearcher()
            mySearcher.SearchRoot = entry

            ' Set the search filter
            Dim safeUser As String = If(user, "").Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
            ' Backslash is escaped first so the backslashes added by the later replacements are
            ' not escaped again. For example, user "a*b" produces the filter
            ' "(samAccountName=a\2ab)".
            mySearcher.Filter = "(samAccountName=" & safeUser & ")"

            ' Specify the attributes to retrieve
            mySearcher.PropertiesToLoad.Add("displayName")

            ' Execute the search
            Dim result As SearchResult = mySearcher.FindOne()

            ' Check if the search returned a result
            If result IsNot Nothing Then
                logger.Info("Authentication successful.")
                ' A user found means the bind succeeded. A search with no result falls through to
                ' the final Return Nothing.
                Return mySearcher
            End If
        Catch ex As Exception
            logger.Warn("Authentication failed.Error: " & ex.Message)
            Return Nothing
        End Try
        Return Nothing
    End Function

End Class

End Namespace
