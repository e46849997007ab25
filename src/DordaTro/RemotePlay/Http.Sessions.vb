Option Compare Text

Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports MimeKit.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports HtmlAgilityPack
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports WebSocketSharp.Net
Imports System.Data.OleDb
Imports System.Web
Imports Newtonsoft.Json
Imports System.Drawing.Imaging
Imports LiteDB
Imports System.ServiceProcess
Imports System.DirectoryServices
Imports System.Management
Imports System.Web.HttpUtility
Imports System.Net.Http.Headers
Imports System.Net.Http


Namespace DordaTro.RemotePlay
Partial Public Class Http

    ''' <summary>
    ''' Stops the listener, clears the running flag and then signals myExitEvent, so anything woken
    ''' by that signal already sees the server as not running.
    ''' </summary>
    Public Sub [Stop]()
        httpsv.Stop()
        Me.myIsRunning = False
        myExitEvent.Set()
    End Sub
    ''' <summary>
    ''' Sends the same text to every session connected to the WebSocket service registered at the
    ''' root path "/".
    ''' </summary>
    Public Sub BroadcastMessageDeviceManagement(message As String)

        httpsv.WebSocketServices("/").Sessions.Broadcast(message)

    End Sub

    ''' <summary>
    ''' Parses an urlencoded login body and authenticates by one of three routes: a local user entry
    ''' with a stored password, a user entry marked adUser and checked against the directory, or a
    ''' directory login whose groups match entries marked adGroup. On success it replaces the user's
    ''' active session record and returns the logged-in index page; every failure returns the text
    ''' from sendLoginFormError instead.
    ''' </summary>
    Public Function processLoginForm(ByVal data As String, ByVal sw As Stream, ByVal response As DordaTroHttpListnerResponse) As String

        Dim username As String
        logger.Info("Entered processLoginForm")
        Dim rpuser As rpuser = Nothing
        username = ""
        Dim loggedin As Boolean = False
        ' Look in database for username etc
        Dim password As String = ""
        Dim domain As String = ""
        ' Every stored session record expires one day after login; the browser cookie carries this
        ' date only when "remember" is present.
        Dim expiryDate As Date = Date.UtcNow.AddDays(1)
        ' Stays empty unless the login succeeds through a group entry; it is then stored on the
        ' session record as adGroup.
        Dim saveAdGroupName As String = ""


        ' Check If it contains member_name and member_password parameters
        If data.Contains("member_name") AndAlso data.Contains("member_password") Then
            logger.Info("Login form contains member_name and member_password")

            ' Get username and password parameters
            Dim ardata As String() = data.Split("&")
            ' Decoding happens after splitting, so encoded ampersands survive:
            ' "member_name=CORP%5Cann&member_password=x%26y" gives the name "CORP\ann" and the
            ' password "x&y".
            username = UrlDecode(ardata(0).Replace("member_name=", ""))

            ' Detect DOMAIN\user
            If username.Contains("\") Then
                ' For "CORP\ann" this gives domain "CORP" and username "ann"; only the first
                ' backslash splits. Without one, domain stays empty and is passed that way to the
                ' directory calls.
                domain = Left(username, username.IndexOf("\"))
                username = username.Substring(username.IndexOf("\") + 1)
                logger.Info($"Domain extracted: {domain}, username cleaned: {username}")
            End If

            password = UrlDecode(ardata(1).Replace("member_password=", ""))

            ' Try to find a matching credential in the db
            Dim col = db.GetCollection(Of rpuser)("users")
            ' EnsureIndex only creates the index if it is missing, so repeating it on every
            ' request does not duplicate it.
            col.EnsureIndex(Function(x) x.Username)

            Dim lowerUsername = username.ToLower
            ' Both sides are lowered, so "Ann" and "ann" match the same entry; if several stored
            ' names differ only by case, FirstOrDefault below takes the first.
            Dim res = col.Find(Function(x) x.Username.ToLower.Equals(lowerUsername), 0, Integer.MaxValue)

            logger.Info($"User lookup results count: {res.Count}")

            ' If we have a match lets check the password
            If res IsNot Nothing AndAlso res.Count > 0 Then
                rpuser = res.FirstOrDefault()
                logger.Info($"User found: {rpuser.Username}")

                Dim errorString As String
                If rpuser.adUser = True Then
                    logger.Info($"Attempting AD authentication for AD user: {rpuser.Username}")

                    ' An empty returned string means the directory accepted the credentials; any
                    ' other text is the error message.
                    errorString = AuthenticateUser(domain, rpuser.Username, password)
                    If errorString = "" Then
                        loggedin = True
                        logger.Info("AD authentication successful")
                    Else
                        ' Only a directory-unreachable error falls back to the stored password;
                        ' any other directory error, such as bad credentials, goes straight back
                        ' to the form.
                        If errorString.Contains("server is not operational") Then
                            logger.Warn("AD server not operational, attempting password fallback")

                            Dim dbpass As String
                            dbpass = PasswordHash.Decode(rpuser.Password)
                            ' Ordinal comparison is case-sensitive and is not affected by Option
                            ' Compare Text, which applies only to the = operator and the Visual
                            ' Basic string functions.
                            If String.Equals(password, dbpass, StringComparison.Ordinal) Then
                                loggedin = True
                                logger.Info("Password fallback successful")
                            Else
                                logger.Warn("Password fallback failed")
                                Return sendLoginFormError(sw, "Error Wrong Password")
                            End If
                        Else
                            logger.Warn($"AD authentication failed: {errorString}")
                            Return sendLoginFormError(sw, errorString)
                        End If
                    End If
                Else
                    logger.Info("Non-AD user, checking hashed password")


                    Dim dbpass As String
                    dbpass = PasswordHash.Decode(rpuser.Password)
                    If String.Equals(password, dbpass, StringComparison.Ordinal) Then
                        loggedin = True
                        logger.Info("Password matched successfully")
                    Else
                        logger.Warn($"Password mismatch for user: {username}")
                        Return sendLoginFormError(sw, "Error Wrong Password")
                    End If
                End If
                ' We found nothing in the db for this user so query ad
            Else
                logger.Info("User not found in DB, attempting AD Group lookup")

                ' For names with no user entry, the directory login must succeed first; its group
                ' names are then matched against entries flagged adGroup, whose Username holds a
                ' group name.
                Dim userSearcher = AuthenticateAdGroup(domain, username, password)
                If Not userSearcher Is Nothing Then
                    Dim groupresults As List(Of String) = GetADGroups(userSearcher)
                    logger.Info($"AD group list retrieved. Group count: {groupresults.Count}")
                    col = db.GetCollection(Of rpuser)("users")
                    col.EnsureIndex(Function(x) x.Username)
                    res = col.Find(Function(x) x.adGroup = True, 0, Integer.MaxValue)

                    ' The first adGroup entry, in collection order, whose name appears in the
                    ' user's groups wins. List.Contains compares case-sensitively, so the group
                    ' name must match the stored entry exactly.
                    For i As Integer = 0 To res.Count - 1
                        If groupresults.Contains(res(i).Username) = True Then
                            loggedin = True
                            logger.Info($"User matched to AD group: {res(i).Username}")
                            If rpuser Is Nothing Then
                                rpuser = New rpuser
                            End If
                            rpuser.isAdmin = res(i).isAdmin
                            rpuser.localSources = res(i).localSources
                            rpuser.presets = res(i).presets
                            ' The built user carries the typed login name but the rights, flags
                            ' and _guid of the matching group entry.
                            rpuser.Username = username
                            rpuser.adGroup = res(i).adGroup
                            rpuser.adUser = res(i).adUser
                            rpuser._guid = res(i)._guid
                            saveAdGroupName = res(i).Username
                            Exit For
                        End If
                    Next
                    If loggedin = False Then
                        logger.Warn("AD group match failed, no user found")
                        Return sendLoginFormError(sw, "Error No User Found")
                    End If
                Else
                    logger.Warn("AD group authentication failed")
                    Return sendLoginFormError(sw, "Error in Username or Password")
                End If
            End If
        Else
            logger.Warn("Missing login form fields (member_name or member_password)")
            Return sendLoginFormError(sw, "Error in Form")
        End If

        ' Every path that reaches here without returning has set loggedin, so the else branch only
        ' guards against later changes.
        If loggedin = True Then
            logger.Info($"Authentication passed. Proceeding to session and cookie setup for: {username}")
            ' Calculate the sessionid and expirey date 

            Dim sessionID As String = Guid.NewGuid().ToString
            Dim selectorToken As String = Guid.NewGuid().ToString
            ' The two random GUIDs are kept only in encoded form on the record; the browser gets
            ' the separate GUID created below as sid.
            Dim encryptedSessionID As String = PasswordHash.Encode(sessionID)
            Dim encryptedSelectorID As String = PasswordHash.Encode(selectorToken)

            Dim col = db.GetCollection(Of RPCookie)("cookies")
            col.EnsureIndex(Function(x) x.Username)

            ' Keeps one active session per user: earlier unexpired records with the exact name are
            ' marked expired and kept, not deleted. String.Equals here is case-sensitive, unlike
            ' the user lookup above.
            Dim res = col.Find(Function(x) x.Username.Equals(username) AndAlso x.IsExpired = False, 0, Integer.MaxValue).ToList
            logger.Info($"Found existing cookies: {res.Count}")
            If res IsNot Nothing AndAlso res.Count > 0 Then
                For i As Integer = 0 To res.Count() - 1
                    Dim rpcook As RPCookie = res(i)
                    rpcook.IsExpired = True
                    col.Update(rpcook)
                    logger.Info($"Expired an old session of {rpcook.Username}")
                Next
            End If


            Dim sid As String = Guid.NewGuid.ToString
            Dim cookie As New WebSocketSharp.Net.Cookie("JSESSIONID", sid)
            ' Without "remember" the cookie has no Expires value and lasts only for the browser
            ' session, while the stored record still expires after one day.
            If data.Contains("remember") Then
                cookie.Expires = expiryDate
                logger.Info($"Remember me is enabled. Cookie expires at: {expiryDate.ToString("yyyy-MM-ddTHH:mm:ssZ")}")
            End If

            response.listenerResponse.AppendCookie(cookie)


            ' Expirey is stored as text in the exact "yyyy-MM-ddTHH:mm:ssZ" format that
            ' readCookies parses back, and SessionID holds the value sent in the JSESSIONID
            ' cookie.
            Dim newCookie As New RPCookie With {.Username = username, .PasswordHash = encryptedSessionID, .SelectorHash = encryptedSelectorID, .Expirey = expiryDate.ToString("yyyy-MM-ddTHH:mm:ssZ"), .SessionID = sid, .adGroup = saveAdGroupName}
            col.Insert(newCookie)
            ' Attaching the new record lets the rest of this request treat the caller as logged in
            ' without re-reading the cookie.
            response.cookieUser = New CookieUser With {.cookie = newCookie}
            logger.Info($"User logged in: {username}")

            Return sendIndexPageLoggedIn(username, rpuser)
        Else
            logger.Warn("Authentication failed despite reaching final block")
            Return sendLoginFormError(sw, "Login Failed")
        End If

    End Function

    ''' <summary>
    ''' Deletes the first cookie record whose SessionID equals id and returns a boxed True, or False
    ''' when none matches.
    ''' </summary>
    Public Function expireSessionfromID(ByVal id As String)
        'deletes cookie and returns true oir false depending upon what happens
        Dim col = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.SessionID)
        Dim res = col.Find(Function(x) x.SessionID.Equals(id), 0, Integer.MaxValue)
        If res IsNot Nothing And res.Count > 0 Then
            col.Delete(res(0).Id)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes every cookie record for the exact user name, expired or not, forcing a new login.
    ''' ToList takes a snapshot so the deletes do not run against the live query.
    ''' </summary>
    Public Function expireSessionfromUser(ByVal user As String)
        'deletes cookie and returns true oir false depending upon what happens
        logger.Info($"Expiring Sessions due to user upate - {user}")
        Dim col = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.Username)
        Dim res = col.Find(Function(x) x.Username.Equals(user), 0, Integer.MaxValue)
        If res IsNot Nothing And res.Count > 0 Then
            For Each c In res.ToList : col.Delete(c.Id) : Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads JSESSIONID from the request's cookies and deletes the first record with that
    ''' SessionID; nothing happens when none matches.
    ''' </summary>
    Public Sub ExpireSession(ByVal header As ExtendedCookie)
        ' Deletes the cookie of this session

        Dim col = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.SessionID)
        Dim sid = header.cookie("JSESSIONID").Value
        Dim res = col.Find(Function(x) x.SessionID.Equals(sid), 0, Integer.MaxValue)
        If res IsNot Nothing And res.Count > 0 Then
            col.Delete(res(0).Id)
        End If

    End Sub

    ''' <summary>
    ''' Reflects the flag readCookies sets only after it has verified the session's expiry date.
    ''' </summary>
    Public Function checkIsLoggedIn(user As ExtendedCookie) As Object
        If user.isLoggedin = True Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' isAdmin is only set by readCookies together with isLoggedin, and only when a user entry was
    ''' found.
    ''' </summary>
    Public Function checkIsLoggedInandAdmin(user As ExtendedCookie) As Object
        If user.isAdmin = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A valid session is enough; otherwise a bearer token must pass the "Read" check, and a
    ''' Nothing result counts as failure.
    ''' </summary>
    Function isApiAuthenticated(ccextend As ExtendedCookie, req As WebSocketSharp.Net.HttpListenerRequest) As Boolean


        If checkIsLoggedIn(ccextend) Then
            Return True
        Else

            Dim tokenResult = CheckBearerToken(req, "Read")
            If tokenResult IsNot Nothing AndAlso tokenResult.isSuccess Then
                Return True
            Else
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns the first unexpired record whose Username equals user exactly, or Nothing.
    ''' </summary>
    Public Function getTokenByUsername(user As String) As RPCookie


        Dim col = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.Username)
        Dim res = col.Find(Function(x) x.Username.Equals(user) And x.IsExpired = False, 0, Integer.MaxValue)

        If res IsNot Nothing And res.Count > 0 Then
            Return res(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds a name-to-value map. Dictionary.Add throws ArgumentException if two cookies share a
    ''' name, and a Nothing collection returns Nothing.
    ''' </summary>
    Public Function cookieCollectionToList(ByVal cookie As WebSocketSharp.Net.CookieCollection) As Dictionary(Of String, String)
        If cookie IsNot Nothing Then
            Dim dict As New Dictionary(Of String, String)
            For i As Integer = 0 To cookie.Count - 1
                dict.Add(cookie(i).Name, cookie(i).Value)
            Next
            Return dict
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns False only when the session record is expired, its date cannot be parsed, or an
    ''' exception occurs. A request with no JSESSIONID or an unknown session returns True but stays
    ''' logged out, so callers must check isLoggedin.
    ''' </summary>
    Public Function readCookies(header As ExtendedCookie) As Boolean
        Try

            logger.Info("readCookies() invoked")

            ' Convert header.Cookies to a Dictionary(Of String, String)
            Dim dict = cookieCollectionToList(header.cookie)

            ' If header.cookie was Nothing, dict is Nothing and this call throws; the Catch below
            ' turns that into False.
            If dict.ContainsKey("JSESSIONID") Then
                Dim sessionID As String = dict("JSESSIONID")
                logger.Info("Found JSESSIONID")

                ' Attempt to get RPCookie from session ID
                Dim cook As RPCookie = Utils.getTokenBySessionID(db, sessionID)

                If cook IsNot Nothing Then
                    logger.Info($"RPCookie found for user: {cook.Username}")

                    ' Set session ID in header
                    header.sessionid = cook.SessionID

                    ' Look up user from session ID
                    Dim lookupuser = Utils.getUserFromSessionID(db, header)

                    If lookupuser Is Nothing Then
                        logger.Info("User not found from session. Trying AD group fallback...")
                        ' Sessions created through a group login have no user entry under their
                        ' name, so the group entry is used and renamed to the login name stored on
                        ' the cookie.
                        lookupuser = Utils.getAdGroupFromSessionID(db, header)
                        If lookupuser IsNot Nothing Then
                            logger.Info($"User found from AD group fallback: {cook.Username}")
                            lookupuser.Username = cook.Username
                        Else
                            logger.Warn("AD group fallback failed")
                        End If
                    Else
                        logger.Info($"User found from session: {lookupuser.Username}")

                    End If

                    ' Check cookie expiration
                    Dim cookieUser As New CookieUser With {.cookie = cook}

                    Dim expiryDate As DateTime
                    ' Parses the same format processLoginForm writes; AssumeUniversal with
                    ' AdjustToUniversal yields a UTC value that can be compared directly with
                    ' UtcNow.
                    If DateTime.TryParseExact(
                    cook.Expirey,
                    "yyyy-MM-ddTHH:mm:ssZ",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal,
                    expiryDate
                ) Then
                        logger.Info($"Parsed cookie expiry date: {expiryDate.ToString("u")}")

                        ' The session is valid only while its expiry is strictly later than now.
                        If DateTime.Compare(expiryDate, DateTime.UtcNow) > 0 Then
                            logger.Info("Cookie expiry date is valid")
                            cookieUser.isExpiryDateVerified = True
                        Else
                            logger.Warn($"Cookie has expired: {expiryDate.ToString("u")}")
                        End If
                    Else
                        logger.Warn($"Failed to parse expiry date: {cook.Expirey}")
                    End If

                    ' Login state is set only on a verified date. When no user or group entry was
                    ' found, the session still counts as logged in, with no user and isAdmin left
                    ' unset.
                    If cookieUser.isExpiryDateVerified Then
                        cookieUser.isLoggedIn = True
                        header.cookieUser = cookieUser
                        header.user = lookupuser
                        header.isLoggedin = True
                        If lookupuser IsNot Nothing Then
                            header.isAdmin = lookupuser.isAdmin
                        End If

                        logger.Info($"Session restored for user: {If(lookupuser?.Username, "unknown")}")

                        Return True
                    Else
                        ' Expire session in DB
                        logger.Warn($"Marking cookie as expired in database for user: {cook.Username}")
                        ' Marking the record expired excludes it from getTokenByUsername and from
                        ' the cleanup in processLoginForm; it is not deleted.
                        cook.IsExpired = True
                        db.GetCollection(Of RPCookie)("cookies").Update(cook)
                        Return False
                    End If
                Else
                    logger.Warn($"No RPCookie found for sessionID: {sessionID}")
                End If
            Else
                logger.Info("No JSESSIONID found in cookie collection")
            End If

            ' Reached when there is no JSESSIONID or no matching record; the request continues
            ' without a session.
            Return True
        Catch ex As Exception
            logger.Error("Exception in readCookies(): " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds raw header text that sets JSESSIONID to an empty value.
    ''' </summary>
    Public Function sendNoAuthCookies() As String
        Dim answer As String
        answer = ""
        answer += "HTTP/1.0 200 OK" & vbCrLf
        answer += "Content-type: text/html" & vbCrLf

        answer += SetCookie("JSESSIONID", "")
        Return answer
    End Function


    ''' <summary>
    ''' For ("JSESSIONID", "") the result is "Set-Cookie: JSESSIONID=; " followed by CRLF.
    ''' </summary>
    Public Function SetCookie(ByVal id As String, ByVal value As String, Optional ByVal expiry As Date = Nothing) As String

        Dim ret As String
        ret = ""


        ret += "Set-Cookie: " & id & "=" & value & "; " & vbCrLf

        Return ret


    End Function
    ''' <summary>
    ''' Copies exactly length bytes into memory in chunks of at most 4096: "10000" reads 4096, 4096
    ''' and then 1808. Convert.ToInt32 throws FormatException on non-numeric text and turns Nothing
    ''' into 0, which gives an empty stream.
    ''' </summary>
    Public Function GetUploadDataFile(ByVal inputStream As Stream, ByVal length As String) As MemoryStream
        Dim content As MemoryStream
        content = New MemoryStream()
        Dim buffsize As Integer = 4096
        Dim to_read As Integer = 0
        to_read = Convert.ToInt32(length)

        Dim buffer() As Byte
        ReDim buffer(buffsize - 1)
        While (to_read > 0)
            Console.WriteLine("starting Read, to_read={0}", to_read)

            Dim numread As Integer = inputStream.Read(buffer, 0, Math.Min(buffsize, to_read))
            Console.WriteLine("read finished, numread={0}", numread)
            ' A zero-byte read while bytes are still expected means the sender closed early, so
            ' the upload is rejected.
            If (numread = 0) Then
                If (to_read = 0) Then
                    Exit While
                Else
                    Throw New Exception("client disconnected during post")
                End If
            End If
            to_read = to_read - numread
            content.Write(buffer, 0, numread)
        End While
        ' Rewinds so the caller reads the upload from its first byte.
        content.Seek(0, SeekOrigin.Begin)
        Return content
    End Function
    ''' <summary>
    ''' Uses an exact, case-sensitive match, unlike the case-insensitive lookup in processLoginForm,
    ''' and returns the first match or Nothing.
    ''' </summary>
    Public Function getUserFromCookie(user As String) As rpuser
        logger.Info($"getUserFromCookie() called with username: {user}")

        Dim col = db.GetCollection(Of rpuser)("users")
        col.EnsureIndex(Function(x) x.Username)
        Dim res = col.Find(Function(x) x.Username.Equals(user), 0, Integer.MaxValue)

        logger.Info($"Query completed for username: {user}, results count: {res.Count}")

        If res IsNot Nothing AndAlso res.Count > 0 Then
            logger.Info($"User found in cookie lookup: {res(0).Username}")
            Return res(0)
        Else
            logger.Warn($"User not found in cookie lookup: {user}")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Both waits share one time budget: with 30000 ms and a stop that took 12000 ms, the start may
    ''' wait 18000 ms. Any exception, including a wait that times out, is caught and discarded, so
    ''' the caller gets no signal of failure.
    ''' </summary>
    Shared Sub RestartService(serviceName As String, timeoutMilliseconds As Integer)
        Dim service As ServiceController = New ServiceController(serviceName)

        Try

            ' TickCount differences give the elapsed milliseconds of the stop phase.
            Dim startTicks As Integer = Environment.TickCount
            Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(timeoutMilliseconds)

            service.[Stop]()
            service.WaitForStatus(ServiceControllerStatus.Stopped, timeout)

            Dim stopTicks As Integer = Environment.TickCount

            ' start the service again
            timeout = TimeSpan.FromMilliseconds(timeoutMilliseconds - (stopTicks - startTicks))
            service.Start()
            service.WaitForStatus(ServiceControllerStatus.Running, timeout)

        Catch
        End Try
    End Sub


End Class

End Namespace
