Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports LiteDB

''' <summary>
''' Session lookups and small helpers shared by Http, the websockets and the settings code.
''' </summary>
Public Module Utils

    Public Function getTokenBySessionID(db As LiteDatabase, sessionid As String) As RPCookie
        Return Helpers.getTokenBySessionID(db, sessionid)
    End Function

    Public Function getUserFromSessionID(db As LiteDatabase, cookie As DordaTro.RemotePlay.ExtendedCookie) As rpuser
        Return getUserFromSessionID(db, cookie.sessionid)
    End Function

    ''' <summary>
    ''' The stored user whose name (any case, as the login matches it) owns the session, or Nothing.
    ''' </summary>
    Public Function getUserFromSessionID(db As LiteDatabase, sessionid As String) As rpuser
        Dim cook = getTokenBySessionID(db, sessionid)
        If cook Is Nothing OrElse cook.Username Is Nothing Then Return Nothing
        Dim name = cook.Username.ToLower
        Return db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.ToLower.Equals(name))
    End Function

    Public Function getAdGroupFromSessionID(db As LiteDatabase, cookie As DordaTro.RemotePlay.ExtendedCookie) As rpuser
        Return getAdGroupFromSessionID(db, cookie.sessionid)
    End Function

    ''' <summary>
    ''' The directory-group record a group login was matched to (RPCookie.adGroup), or Nothing.
    ''' </summary>
    Public Function getAdGroupFromSessionID(db As LiteDatabase, sessionid As String) As rpuser
        Dim cook = getTokenBySessionID(db, sessionid)
        If cook Is Nothing OrElse String.IsNullOrEmpty(cook.adGroup) Then Return Nothing
        Dim group = cook.adGroup
        Return db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals(group) AndAlso x.adGroup = True)
    End Function

    Public Function IsValidIPAddress(ip As String) As Boolean
        Dim address As Net.IPAddress = Nothing
        Return ip IsNot Nothing AndAlso ip.Trim.Split(".").Length = 4 AndAlso Net.IPAddress.TryParse(ip.Trim, address)
    End Function

    ''' <summary>
    ''' The Livewire channel number of a source's multicast address (239.192.x.y gives x * 256 + y),
    ''' the inverse of Common.ToLivewireAddress.
    ''' </summary>
    Public Function get_livewirenumber(multicastAddress As String) As Integer
        Dim b = Net.IPAddress.Parse(multicastAddress).GetAddressBytes()
        Return b(2) * 256 + b(3)
    End Function

    ''' <summary>
    ''' The certificate at sslcertpath (a path relative to the program's folder, or absolute) opened with
    ''' sslpassword, or Nothing when none is set or it doesn't load.
    ''' </summary>
    Public Function TryLoadCert(settings As RemoteServerSettings) As X509Certificate2
        If String.IsNullOrEmpty(settings.sslcertpath) Then Return Nothing
        Try
            Return New X509Certificate2(IO.Path.Combine(My.Application.Info.DirectoryPath, settings.sslcertpath), settings.sslpassword, X509KeyStorageFlags.Exportable)
        Catch ex As Exception
            settings.logger?.Error("Certificate " & settings.sslcertpath & " did not load: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The connection's own stream under a websocket-sharp response (its internal ResponseStream keeps it in
    ''' the private field _stream), for writing a hand-made status line and headers.
    ''' </summary>
    Public Function GetBaseStream(response As WebSocketSharp.Net.HttpListenerResponse) As IO.Stream
        Dim os = response.OutputStream
        Return DirectCast(os.GetType().GetField("_stream", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(os), IO.Stream)
    End Function

    Public Function CreateSetting(name As String, value As Object, doc As XmlDocument) As XmlNode
        Dim node = doc.CreateElement(name)
        node.InnerText = value.ToString
        Return node
    End Function
End Module
