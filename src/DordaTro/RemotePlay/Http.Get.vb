Option Compare Text

Imports LiteDB
Imports log4net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.IO
Imports System.Net
Imports System.Text
Imports NAudio.Wave
Imports WebSocketSharp.Server


Namespace DordaTro.RemotePlay
Partial Public Class Http

    ''' <summary>
    ''' Called when a HTTP request is made to the server
    ''' </summary>
    Public Sub ProcessGet(sender As Object, e As HttpRequestEventArgs)
        ' The body is gathered here. Each branch below does one of four things: it fills buffer,
        ' rewrites rawurl to a name resolved after the branches, sets a status or redirect, or
        ' hands the connection to a streaming writer and returns. After the branches, a
        ' still-empty buffer without a 302 triggers the lookup in embedded resources and the www
        ' folder. The content type is then set from the extension and the response is closed.
        Dim buffer As Byte() = Nothing
        Dim request As WebSocketSharp.Net.HttpListenerRequest = e.Request

        ' The wrapper carries the request's cookies into readCookies and the login checks, and
        ' later also the stream guid set by the streaming branches.
        Dim extendedCookie As New ExtendedCookie With {.cookie = request.Cookies}

        ' Branches write through response.listenerResponse; the download branches set headers on
        ' e.Response directly.
        Dim response As New DordaTroHttpListnerResponse(e.Response)



        ' Only the /getuserpresets branch replaces this placeholder user.
        Dim User As New rpuser

        AllowOwnOrigin(request, response)


        ' A request whose cookies readCookies rejects gets an emptied JSESSIONID cookie and an
        ' immediate close with no body. No branch below runs.
        If readCookies(extendedCookie) = False Then
            response.listenerResponse.AppendCookie(New WebSocketSharp.Net.Cookie("JSESSIONID", ""))
            response.listenerResponse.Close()
            Exit Sub
        End If

        ' rawurl is the path with its query. Option Compare Text makes the = tests below ignore
        ' case, but the String methods Equals and Contains compare ordinally and StartsWith
        ' compares by culture, so those tests are case-sensitive.
        Dim rawurl As String = request.RawUrl

        ' This test comes first, so any URL containing "remoteplaymini" anywhere, even in its
        ' query, is answered with rpmini.html through the lookup after the branches.
        If rawurl.Contains("remoteplaymini") = True Then

            rawurl = "rpmini.html"
        ElseIf rawurl = "/loadLanguage" Then


            response.listenerResponse.ContentType = "text/json"

            ' The language setting picks the resource: a language of "en" reads ".lang.en.json".
            buffer = ReadAllBytes(GetEmbeddedResource(".lang." & RpServer.settings.language & ".json"))


        ElseIf rawurl = "/css?family=Lato:400" Then

            response.listenerResponse.ContentType = "text/css"

            ' Only this exact path and query match; any other font query falls through to the
            ' later branches.
            buffer = ReadAllBytes(GetEmbeddedResource(".css.font2.css"))

        ElseIf rawurl.Contains("/deviceIcons") Then

            ' Path.GetFileName keeps only the last segment, so "/deviceIcons/a/b.png" reads b.png
            ' from the deviceIcons folder beside the program.
            Dim imagepath As String = My.Application.Info.DirectoryPath & "\deviceIcons\" & Path.GetFileName(rawurl)


            ' The three caught errors leave buffer Nothing, so the lookup after the branches still
            ' searches resources and the www folder for the name; it answers 404 if that search
            ' also fails.
            Try

                buffer = File.ReadAllBytes(imagepath)

            Catch ex As FileNotFoundException


            Catch ex As IOException


            Catch ex As UnauthorizedAccessException


            End Try

        ElseIf rawurl.Contains("/downloadFirmwareFile") Then

            ' Path.GetFileName on the decoded name keeps the read inside the firmware folder.
            Dim fileName = System.Net.WebUtility.UrlDecode(request.QueryString("name"))

            Dim filePath As String = Path.Combine(Path.Combine(My.Application.Info.DirectoryPath, "firmware"), Path.GetFileName(fileName))

            If filePath IsNot Nothing Then
                Try
                    buffer = File.ReadAllBytes(filePath)

                    ' The download headers are set only after the read succeeds. A failed read
                    ' leaves buffer Nothing and falls through to the lookup after the branches.
                    e.Response.ContentType = "application/octet-stream"
                    e.Response.AddHeader("Content-Disposition", $"attachment; filename={Path.GetFileName(filePath)}")

                Catch ex As FileNotFoundException
                    ' File not found
                Catch ex As IOException
                    ' Error reading file
                Catch ex As UnauthorizedAccessException
                    ' Permission denied
                End Try
            End If
        ElseIf rawurl.Equals("/getuserpresets") Then

            ' "[]" is the answer when no preset document is found.
            Dim presetDoc = "[]"


            ' A local user's presets live on the user record. A user found only through the AD
            ' group of the session has presets in "aduserpresets", keyed by the cookie's user
            ' name.
            User = getUserFromCookie(extendedCookie.user.Username)

            If User Is Nothing Then

                User = Utils.getAdGroupFromSessionID(db, extendedCookie)

                If User IsNot Nothing Then
                    Dim preset As aduserpreset = db.GetCollection(Of aduserpreset)("aduserpresets").FindOne(Function(x) x.Username.Equals(extendedCookie.user.Username))

                    If preset IsNot Nothing Then
                        presetDoc = preset.presets
                    End If


                End If

            Else

                ' A user with no presets stored gets the default "[]".
                presetDoc = If(User.presets, presetDoc)


            End If


            buffer = System.Text.Encoding.UTF8.GetBytes(presetDoc)


        ElseIf rawurl.Contains("/downloadfile") Then

            ' Searches each direct subfolder of deviceBackups, one level deep, for an .xml file
            ' with that name, and the first match wins. Files lying directly in deviceBackups are
            ' not searched, and a missing deviceBackups folder makes GetDirectories throw.
            Dim xmlFileName = WebUtility.UrlDecode(request.QueryString("name"))
            Dim backupFolder = Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups")

            ' Search each device backup folder for the file
            Dim filePath As String = Nothing

            For Each folder In Directory.GetDirectories(backupFolder)
                For Each file In Directory.GetFiles(folder, "*.xml")
                    ' The = test ignores case under Option Compare Text, so a request for
                    ' "Backup.XML" finds backup.xml.
                    If Path.GetFileName(file) = xmlFileName Then
                        filePath = file
                        Exit For
                    End If

                Next

                ' Exit For inside the inner loop leaves only that loop; this second test stops the
                ' folder loop once a file is found.
                If filePath IsNot Nothing Then Exit For

            Next

            If filePath IsNot Nothing Then
                Try
                    buffer = File.ReadAllBytes(filePath)
                    e.Response.ContentType = "application/octet-stream"
                    e.Response.AddHeader("Content-Disposition", $"attachment; filename={Path.GetFileName(filePath)}")



                Catch ex As FileNotFoundException
                    ' File not found
                Catch ex As IOException
                    ' Error reading file
                Catch ex As UnauthorizedAccessException
                    ' Permission denied
                End Try

            End If

        ElseIf rawurl.Equals("/userlists") Then


            ' Serialized with default settings, unlike /customlists, which uses
            ' IgnoreGuidsResolver.
            Dim customLists As IEnumerable(Of RPList) = db.GetCollection(Of RPList)("customlists").FindAll()

            Dim jstring = JsonConvert.SerializeObject(customLists)

            buffer = Encoding.UTF8.GetBytes(jstring)

        ElseIf rawurl.Contains("/previewfile") Then

            ' Finds the file by the same search as /downloadfile but sends no attachment headers,
            ' so the browser shows the XML instead of saving it.
            Dim xmlFileName = WebUtility.UrlDecode(request.QueryString("name"))
            Dim backupFolder = Path.Combine(My.Application.Info.DirectoryPath, "deviceBackups")

            ' Search each device backup folder for the file
            Dim filePath As String = Nothing

            For Each folder In Directory.GetDirectories(backupFolder)
                For Each file In Directory.GetFiles(folder, "*.xml")
                    If Path.GetFileName(file) = xmlFileName Then
                        filePath = file
                        Exit For
                    End If


                Next

                If filePath IsNot Nothing Then Exit For


            Next

            If filePath IsNot Nothing Then
                Try
                    buffer = File.ReadAllBytes(filePath)



                Catch ex As FileNotFoundException
                    ' File not found
                Catch ex As IOException
                    ' Error reading file
                Catch ex As UnauthorizedAccessException
                    ' Permission denied
                End Try

            End If
        ElseIf rawurl.Contains("/getFirmware") Then
            ' Define folder for firmware files
            Dim firmwareFolder As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "firmware")

            ' Create the folder if it doesn't exist
            If Not Directory.Exists(firmwareFolder) Then

                ' Creating the folder lets the listing below return an empty array on first use
                ' instead of throwing.
                Directory.CreateDirectory(firmwareFolder)

            End If

            ' Create a list to hold file information
            Dim firmwareList As New List(Of Object)

            ' Get all files in the firmware folder
            For Each filePath As String In Directory.GetFiles(firmwareFolder)
                ' Each firmware file is reported by name, creation time and size.
                Dim fileInfo As New FileInfo(filePath)

                ' Add file name, formatted creation time, and file size to the list
                Dim fileName As String = fileInfo.Name ' Get the name of the file
                ' Local creation time in 24-hour form.
                Dim creationTime As String = fileInfo.CreationTime.ToString("yyyy-MM-dd HH:mm:ss") ' Format the creation time
                ' Bytes are divided twice by 1024: a file of 3,145,728 bytes shows as "3.00 MB".
                ' The decimal separator follows the current culture.
                Dim fileSizeMB As String = (fileInfo.Length / 1024 / 1024).ToString("F2") & " MB" ' Convert size to MB and format it to 2 decimal places

                ' Add the file info (name, creation time, and size) to the list
                firmwareList.Add(New With {.Name = fileName, .DateAdded = creationTime, .Size = fileSizeMB})

            Next

            ' Format firmware list into a JSON array
            If firmwareList.Count = 0 Then

                ' An empty list also serializes as "[]", so the client always receives a JSON
                ' array.
                Dim emptyResponse As String = JsonConvert.SerializeObject(New Object() {})
                buffer = System.Text.Encoding.UTF8.GetBytes(emptyResponse)

            Else
                Dim responseContent As String = JsonConvert.SerializeObject(firmwareList)
                buffer = System.Text.Encoding.UTF8.GetBytes(responseContent)
            End If

            ' rawurl keeps "/getFirmware", so the extension checks at the end leave this JSON type
            ' in place.
            response.listenerResponse.StatusCode = 200
            response.listenerResponse.ContentType = "application/json"
        ElseIf rawurl.Contains("/defaultIcons") Then

            ' Handled like /deviceIcons, reading from the defaultIcons folder beside the program.
            Dim imagepath As String = My.Application.Info.DirectoryPath & "\defaultIcons\" & Path.GetFileName(rawurl)


            Try

                buffer = File.ReadAllBytes(imagepath)

            Catch ex As FileNotFoundException


            Catch ex As IOException


            Catch ex As UnauthorizedAccessException


            End Try

        ElseIf Not (rawurl.Contains("/defaultIcons")) Then

            ' Every remaining URL reaches this block, because the branch before it takes all URLs
            ' that contain /defaultIcons.
            If rawurl.Equals("/hwid") Then

                ' The body is the licence's hardware ID as plain text.
                buffer = System.Text.Encoding.UTF8.GetBytes(RemotePlayServer.EPLicence.tlli.GetActualHardwareID.ToString)

            ElseIf rawurl.Contains("/getcerts") Then

                ' The whole sslcertificates collection is returned as indented JSON.
                Dim LiteColl As LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
                LiteColl.EnsureIndex(Function(x) x.Filename)

                Dim jstring = JsonConvert.SerializeObject(LiteColl.FindAll, Formatting.Indented)

                buffer = System.Text.Encoding.UTF8.GetBytes(jstring)


            ElseIf rawurl.Contains("/getapikeys") Then

                buffer = Encoding.UTF8.GetBytes(GetClientKeys(extendedCookie))


            ElseIf rawurl.StartsWith("/serversettings") Then

                ' The response body comes from buildJsonArray_serversettings, which receives the
                ' request's cookie state.
                buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_serversettings(extendedCookie))

            ElseIf rawurl.StartsWith("/listeditor.html") Then

                ' Rewritten names are resolved after the branches: "listeditor.html" becomes the
                ' resource name "listeditor.html", and the .html ending sets the type to
                ' text/html.
                rawurl = "listeditor.html"

            ElseIf rawurl.Equals("/fonts/glyphicons-halflings-regular.woff2") Then

                ' Replacing "/" with "." turns this into the resource name
                ' "fonts.glyphicons-halflings-regular.woff2"; the .woff2 ending then sets the font
                ' type.
                rawurl = "fonts/glyphicons-halflings-regular.woff2"

            ElseIf rawurl.Equals("/fonts/glyphicons-halflings-regular.woff") Then

                rawurl = "fonts/glyphicons-halflings-regular.woff"

            ElseIf rawurl.Equals("/fonts/glyphicons-halflings-regular.tff") Then

                rawurl = "fonts/glyphicons-halflings-regular.tff"

            ElseIf rawurl.Contains("UyBMtLsHKBKXelqf4x7VRQ") Then

                ' The target is given already in resource form, with dots in place of slashes.
                rawurl = "fonts.UyBMtLsHKBKXelqf4x7VRQ.woff2"

            ElseIf rawurl.Contains("fontello.svg") Then

                rawurl = "fonts/fontello.svg"

            ElseIf rawurl.Contains("fontello.woff") Then

                rawurl = "fonts/fontello.woff"

            ElseIf rawurl.Contains("fontello.ttf") Then

                rawurl = "fonts/fontello.ttf"

            ElseIf rawurl.Contains("1YwB1sO8YE1Lyjf12WNiUA") Then

                ' The leading "/" becomes "." in the lookup, so the resource name starts with a
                ' dot, like the ".favicon.ico" names passed directly elsewhere.
                rawurl = "/fonts/1YwB1sO8YE1Lyjf12WNiUA.woff2"

            ElseIf rawurl.Equals("/img/zTreeStandard.png") = True Or rawurl.Equals("/css/img/zTreeStandard.png") Then

                ' Both the root and the css-relative path of the tree image map to the same
                ' resource.
                rawurl = "graphics/zTreeStandard.png"


            ElseIf rawurl.Equals("/images/sort_both.png") Then

                rawurl = "graphics/sort_both.png"

            ElseIf rawurl.Equals("/images/sort_asc.png") Then

                rawurl = "graphics/sort_asc.png"

            ElseIf rawurl.Equals("/images/sort_desc.png") Then

                rawurl = "graphics/sort_desc.png"

            ElseIf rawurl.Contains("metro.png") Then

                ' Contains matches these images under any folder the page asks for them.
                rawurl = "graphics/metro.png"

            ElseIf rawurl.Contains("line_conn.png") Then

                rawurl = "graphics/line_conn.png"

            ElseIf rawurl.Contains("loading.gif") Then

                rawurl = "graphics/loading.gif"

            ElseIf rawurl.Contains("/favicon.ico") Then

                response.listenerResponse.ContentType = "image/x-icon"

                ' Served straight from the embedded resource, without the lookup after the
                ' branches.
                buffer = ReadAllBytes(GetEmbeddedResource(".favicon.ico"))
            ElseIf rawurl.Equals("/api/sources") Then

                ' API endpoint for sources - returns JSON with error handling
                If Me.isApiAuthenticated(extendedCookie, request) Then
                    ' isApiAuthenticated takes both the cookie and the request, so API clients can
                    ' pass without a browser session. A refusal gets a JSON 401 instead of a login
                    ' redirect.
                    response.listenerResponse.ContentType = "application/json"
                    ' The builder is told whether the caller is a logged-in admin.
                    buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_deviceadvdsrc(checkIsLoggedInandAdmin(extendedCookie)))

                Else
                    response.listenerResponse.StatusCode = 401
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")

                End If
            ElseIf rawurl.Equals("/api/devices") Then

                ' API endpoint for devices - returns JSON with error handling
                If Me.isApiAuthenticated(extendedCookie, request) Then
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_devices(checkIsLoggedInandAdmin(extendedCookie)))

                Else
                    response.listenerResponse.StatusCode = 401
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")

                End If
            ElseIf rawurl.StartsWith("/getsources") Then

                ' Get local sources
                Dim localSources As String = buildJsonArray_deviceadvdsrc(checkIsLoggedInandAdmin(extendedCookie))

                ' Aggregate with federation if enabled
                If federationManager IsNot Nothing Then
                    Try
                        ' .Result blocks this request until the federated servers answer. Any
                        ' exception arrives wrapped by the task, is logged, and the local list is
                        ' served unchanged.
                        localSources = federationManager.GetAggregatedSourcesAsync(localSources).Result
                    Catch ex As Exception
                        logger.Error("[Federation] Error aggregating sources: " & ex.Message)
                    End Try
                End If

                buffer = System.Text.Encoding.UTF8.GetBytes(localSources)

            ElseIf rawurl.StartsWith("/api/federation/token") Then

                ' ========== REMOTE TOKEN REQUEST ==========
                ' Fetch auth token from a remote server via federation
                If checkIsLoggedIn(extendedCookie) = True AndAlso federationManager IsNot Nothing Then
                    ' This branch needs a login but not admin rights. A missing server parameter
                    ' gives 400, a Nothing result gives 404, and an exception gives 500 with its
                    ' message.
                    Dim serverName = request.QueryString("server")
                    If Not String.IsNullOrEmpty(serverName) Then
                        Try
                            Dim tokenResult = federationManager.GetRemoteTokenAsync(serverName).Result
                            If tokenResult IsNot Nothing Then
                                response.listenerResponse.ContentType = "application/json"
                                buffer = System.Text.Encoding.UTF8.GetBytes(tokenResult.ToString())
                            Else
                                response.listenerResponse.StatusCode = 404
                                buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Server not found or auth failed""}")
                            End If
                        Catch ex As Exception
                            response.listenerResponse.StatusCode = 500
                            ' Double quotes in the message become apostrophes so that the
                            ' hand-built JSON string stays well formed: He said "x" becomes He
                            ' said 'x'.
                            buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""" & ex.Message.Replace("""", "'") & """}")
                        End Try
                    Else
                        response.listenerResponse.StatusCode = 400
                        buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Missing server parameter""}")
                    End If
                Else
                    response.listenerResponse.StatusCode = 401
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")
                End If

            ElseIf rawurl.StartsWith("/api/federation/servers/") AndAlso rawurl.EndsWith("/sources") Then

                ' API endpoint for getting sources from a specific federated server (proxied)
                ' Returns token-filtered sources - requires at least Viewer role
                If isApiAuthenticated(extendedCookie, request) Then
                    If federationManager IsNot Nothing Then
                        Try
                            ' Parse server name from URL: /api/federation/servers/{name}/sources
                            Dim urlParts = rawurl.Split("/"c)
                            ' Splitting "/api/federation/servers/main/sources" on "/" gives "",
                            ' "api", "federation", "servers", "main", "sources", so index 4 is
                            ' "main". A percent-encoded name stays encoded, because rawurl is not
                            ' decoded.
                            Dim serverName As String = urlParts(4) ' Server name is after /api/federation/servers/
                            Dim sourcesResult = federationManager.GetServerSourcesAsync(serverName).Result
                            If sourcesResult IsNot Nothing Then
                                response.listenerResponse.ContentType = "application/json"
                                buffer = System.Text.Encoding.UTF8.GetBytes(sourcesResult.ToString())
                            Else
                                response.listenerResponse.StatusCode = 404
                                response.listenerResponse.ContentType = "application/json"
                                buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Server not found""}")
                            End If
                        Catch ex As Exception
                            response.listenerResponse.StatusCode = 500
                            response.listenerResponse.ContentType = "application/json"
                            buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""" & ex.Message.Replace("""", "'") & """}")
                        End Try
                    Else
                        ' With no federation manager this branch answers 400 in JSON, while the
                        ' server list branch below returns an empty array.
                        response.listenerResponse.StatusCode = 400
                        response.listenerResponse.ContentType = "application/json"
                        buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Federation not configured""}")
                    End If
                Else
                    response.listenerResponse.StatusCode = 401
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")
                End If

            ElseIf rawurl.StartsWith("/api/federation/servers/") AndAlso rawurl.EndsWith("/devices") Then

                ' API endpoint for getting devices from a specific federated server (proxied)
                ' Returns token-filtered devices - requires at least Viewer role
                If isApiAuthenticated(extendedCookie, request) Then
                    If federationManager IsNot Nothing Then
                        Try
                            ' Parse server name from URL: /api/federation/servers/{name}/devices
                            Dim urlParts = rawurl.Split("/"c)
                            Dim serverName As String = urlParts(4) ' Server name is after /api/federation/servers/
                            Dim devicesResult = federationManager.GetServerDevicesAsync(serverName).Result
                            If devicesResult IsNot Nothing Then
                                response.listenerResponse.ContentType = "application/json"
                                buffer = System.Text.Encoding.UTF8.GetBytes(devicesResult.ToString())
                            Else
                                response.listenerResponse.StatusCode = 404
                                response.listenerResponse.ContentType = "application/json"
                                buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Server not found""}")
                            End If
                        Catch ex As Exception
                            response.listenerResponse.StatusCode = 500
                            response.listenerResponse.ContentType = "application/json"
                            buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""" & ex.Message.Replace("""", "'") & """}")
                        End Try
                    Else
                        response.listenerResponse.StatusCode = 400
                        response.listenerResponse.ContentType = "application/json"
                        buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Federation not configured""}")
                    End If
                Else
                    response.listenerResponse.StatusCode = 401
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")
                End If

            ElseIf rawurl.StartsWith("/api/federation/servers") Then

                ' API endpoint for server status - returns JSON with connection status
                If checkIsLoggedInandAdmin(extendedCookie) = True AndAlso federationManager IsNot Nothing Then
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes(federationManager.GetServerStatuses().ToString())
                ElseIf federationManager Is Nothing Then
                    response.listenerResponse.ContentType = "application/json"
                    buffer = System.Text.Encoding.UTF8.GetBytes("[]")
                Else
                    response.listenerResponse.StatusCode = 401
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")
                End If

            ElseIf rawurl.StartsWith("/api/federation/test") Then

                ' API endpoint for testing server connectivity (with token request)
                If checkIsLoggedInandAdmin(extendedCookie) = True AndAlso federationManager IsNot Nothing Then
                    Dim serverName = request.QueryString("server")
                    If Not String.IsNullOrEmpty(serverName) Then
                        Try
                            Dim testResult = federationManager.TestServerAsync(serverName).Result
                            If testResult IsNot Nothing Then
                                response.listenerResponse.ContentType = "application/json"
                                buffer = System.Text.Encoding.UTF8.GetBytes(testResult.ToString())
                            Else
                                response.listenerResponse.StatusCode = 404
                                buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Server not found""}")
                            End If
                        Catch ex As Exception
                            response.listenerResponse.StatusCode = 500
                            buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""" & ex.Message.Replace("""", "'") & """}")
                        End Try
                    Else
                        response.listenerResponse.StatusCode = 400
                        buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Missing server parameter""}")
                    End If
                Else
                    response.listenerResponse.StatusCode = 401
                    buffer = System.Text.Encoding.UTF8.GetBytes("{""error"":""Unauthorized""}")
                End If

            ElseIf rawurl.StartsWith("/getdevicelist") Then

                ' Returns the same device JSON as /api/devices, but without the API authentication
                ' check.
                buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_devices(checkIsLoggedInandAdmin(extendedCookie)))


            ElseIf rawurl = "/fonts/fontello" Then

                response.listenerResponse.ContentType = "text/css"

                ' Served straight from the embedded CSS resource.
                buffer = ReadAllBytes(GetEmbeddedResource(".css.font.css"))

            ElseIf rawurl = "/webfonts/fa-solid-900.woff" Then

                ' The lookup after the branches turns this into ".fonts.fa-solid-900.woff", and
                ' the .woff ending sets the type.
                rawurl = "/fonts/fa-solid-900.woff"

            ElseIf rawurl = "/webfonts/fa-solid-900.woff2" Then

                rawurl = "/fonts/fa-solid-900.woff2"


            ElseIf rawurl = "/webfonts/fa-solid-900.tff" Then

                rawurl = "/fonts/fa-solid-900.tff"

            ElseIf rawurl = "/fonts/fontawesome-webfont.woff2?v=4.5.0" Then

                ' The rewrite drops the "?v=4.5.0" version query so the resource name and the
                ' extension test both match.
                rawurl = "/fonts/fontawesome-webfont.woff2"

            ElseIf rawurl = "/fonts/fontawesome-webfont.woff?v=4.5.0" Then

                rawurl = "/fonts/fontawesome-webfont.woff"

            ElseIf rawurl = "/fonts/fontawesome-webfont.tff?v=4.5.0" Then

                rawurl = "/fonts/fontawesome-webfont.tff"
            ElseIf rawurl.Equals("/users") Then

                ' Non-admins are redirected. Redirect makes the status 302, which skips the lookup
                ' after the branches and leaves an empty body.
                If checkIsLoggedInandAdmin(extendedCookie) = True Then

                    ' The query's descending order is replaced by the OrderBy on Username, which
                    ' decides the order of the output.
                    Dim listUsers As IEnumerable(Of rpuser) = db.GetCollection(Of rpuser)("users").Find(Query.All(Query.Descending))
                    Dim listUsersSorted As IOrderedEnumerable(Of rpuser) = listUsers.OrderBy(Function(x) x.Username)

                    ' Create a JArray to hold the JObjects
                    Dim jsonArray As New JArray

                    ' Loop through the data and add each JObject to the JArray
                    For i = 0 To listUsersSorted.Count - 1
                        Dim rowArray As New JObject

                        ' Add values to the JObject
                        rowArray.Add("_guid", listUsersSorted(i)._guid)
                        rowArray.Add("Id", listUsersSorted(i).Id)
                        rowArray.Add("isAdmin", listUsersSorted(i).isAdmin)
                        rowArray.Add("Username", listUsersSorted(i).Username)
                        rowArray.Add("adUser", listUsersSorted(i).adUser)
                        rowArray.Add("localSources", listUsersSorted(i).localSources)
                        rowArray.Add("adGroup", listUsersSorted(i).adGroup)

                        ' The stored password is decoded and sent as Base64 of its UTF-8 bytes, so
                        ' "abc" is sent as "YWJj".
                        Dim password As String = PasswordHash.Decode(listUsersSorted(i).Password)
                        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(password)
                        rowArray.Add("Password", Convert.ToBase64String(bytes))

                        ' Add rowArray to jsonArray
                        jsonArray.Add(rowArray)
                    Next


                    ' Serialize the JArray
                    Dim JsonString As String = JsonConvert.SerializeObject(jsonArray, Formatting.Indented, New JsonSerializerSettings With {.ContractResolver = New IgnoreGuidsResolver(),
                                                                                                                                            .Error = Sub(serializer, err)
                                                                                                                                                         ' Marking each error handled makes the serializer
                                                                                                                                                         ' skip a member that fails instead of failing the
                                                                                                                                                         ' whole response.
                                                                                                                                                         err.ErrorContext.Handled = True
                                                                                                                                                     End Sub})
                    buffer = Encoding.UTF8.GetBytes(JsonString)

                Else
                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                End If
            ElseIf rawurl.Contains("/getdevicepdf") Then

                ' Builds a fixed sample page: the title, "Hello, World!" and a grid of five rows
                ' by three columns of labelled cells. No device data goes into it.
                Dim document As New PdfDocument()
                document.Info.Title = "Created with PDFsharp"

                ' Create an empty page
                Dim page As PdfPage = document.AddPage()

                ' Get an XGraphics object for drawing
                Dim gfx As XGraphics = XGraphics.FromPdfPage(page)

                ' Create a font
                Dim font As New XFont("Verdana", 20, XFontStyleEx.Italic)

                ' Draw the text
                gfx.DrawString("Hello, World!", font, XBrushes.Black, New XRect(0, 0, page.Width, page.Height), XStringFormats.TopCenter)


                ' Define table properties
                Dim startY As Double = 100
                Dim startX As Double = 50
                Dim rowCount As Integer = 5
                Dim columnCount As Integer = 3
                Dim cellHeight As Double = 40
                ' The grid leaves 50 points at each side and splits the rest into three columns: a
                ' page W points wide gives cells (W − 100) / 3 wide.
                Dim cellWidth As Double = (page.Width - 2 * startX) / columnCount

                ' Draw the table
                For row As Integer = 0 To rowCount - 1
                    For column As Integer = 0 To columnCount - 1
                        gfx.DrawRectangle(XPens.Black, startX + column * cellWidth, startY + row * cellHeight, cellWidth, cellHeight)
                        ' Labels are 1-based: row 0, column 2 is labelled "Cell 1,3".
                        gfx.DrawString(String.Format("Cell {0},{1}", row + 1, column + 1), New XFont("Verdana", 10, XFontStyleEx.Regular), XBrushes.Black, New XRect(startX + column * cellWidth, startY + row * cellHeight, cellWidth, cellHeight), XStringFormats.Center)
                    Next
                Next

                ' Send PDF to browser
                Using stream As New MemoryStream()
                    ' Passing False leaves the stream open, so ToArray can still read it inside
                    ' the Using block.
                    document.Save(stream, False)
                    buffer = stream.ToArray()

                    response.listenerResponse.ContentType = "application/pdf"


                End Using
            ElseIf rawurl.Contains("/getdeviceschedules") Then

                response.listenerResponse.StatusCode = 200


                ' These are the tasks DeviceManagement.Schedule inserts into "deviceSchedule" and
                ' OnStatusChanged keeps current.
                Dim schedulesRaw = db.GetCollection(Of ITask)("deviceSchedule").FindAll.ToList


                Dim schedulesJson = JsonConvert.SerializeObject(schedulesRaw)

                buffer = System.Text.Encoding.UTF8.GetBytes(schedulesJson)

            ElseIf rawurl.Contains("/getdevices") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then


                    ' The dictionary is keyed by device IP string, and each value holds the
                    ' device's pattern and Livewire terminal.
                    Dim allDevices As Dictionary(Of String, AxiaDeviceManagementPattern) = terminals

                    ' Serialize all devices
                    Dim JsonString As String = JsonConvert.SerializeObject(allDevices, Formatting.Indented, New JsonSerializerSettings With {.ContractResolver = New IgnoreGuidsResolver(),
                                                                                                                                            .Error = Sub(serializer, err)
                                                                                                                                                         err.ErrorContext.Handled = True
                                                                                                                                                     End Sub
                                                                                                                                            })

                    buffer = Encoding.UTF8.GetBytes(JsonString)

                Else


                    ' This redirect builds an absolute URL from the request's scheme and
                    ' authority. It sets 302, closes and returns itself, so it skips the shared
                    ' ending.
                    Dim newPath As String = "/login.html"
                    Dim newUri As Uri = request.Url

                    Dim newUrl As String = $"{newUri.Scheme}://{newUri.Authority}{newPath}"
                    response.listenerResponse.StatusCode = 302
                    response.listenerResponse.Redirect(newUrl)
                    response.listenerResponse.Close()
                    Return


                End If

            ElseIf rawurl.Equals("/getdevicebackup") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then

                    ' Entries are ordered by StringHelper.IpAddressLabel of their device IP; the
                    ' descending query order does not survive that OrderBy.
                    Dim listBackupDevices As IEnumerable(Of RPDeviceCred) = db.GetCollection(Of RPDeviceCred)("devicebackup").Find(Query.All(Query.Descending))

                    Dim listBackupSorted As IOrderedEnumerable(Of RPDeviceCred) = listBackupDevices.OrderBy(Function(x) StringHelper.IpAddressLabel(x.DeviceIP))

                    ' Create a JArray to hold the JObjects
                    Dim jsonArray As New JArray

                    ' Loop through the data and add each JObject to the JArray
                    For i = 0 To listBackupSorted.Count - 1
                        Dim rowArray As New JObject

                        ' Add values to the JObject
                        rowArray.Add("_guid", listBackupSorted(i)._guid)
                        rowArray.Add("Id", listBackupSorted(i).Id)
                        rowArray.Add("User", listBackupSorted(i).User)
                        rowArray.Add("DeviceIP", listBackupSorted(i).DeviceIP)
                        rowArray.Add("DeviceName", listBackupSorted(i).DeviceName)

                        Dim password As String = PasswordHash.Decode(listBackupSorted(i).Password)
                        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(password)
                        ' The device password is sent in the same Base64 form as the user
                        ' passwords in /users.
                        rowArray.Add("Password", Convert.ToBase64String(bytes))

                        ' Add rowArray to jsonArray
                        jsonArray.Add(rowArray)

                    Next

                    ' Serialize the JArray
                    Dim JsonString As String = JsonConvert.SerializeObject(jsonArray, Formatting.Indented, New JsonSerializerSettings With {.ContractResolver = New IgnoreGuidsResolver(),
                                                                                                                                           .Error = Sub(serializer, err)
                                                                                                                                                        err.ErrorContext.Handled = True
                                                                                                                                                    End Sub
                                                                                                                                           })

                    buffer = Encoding.UTF8.GetBytes(JsonString)


                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)

                End If


            ElseIf rawurl.StartsWith("/customlists") Then

                ' Results 
                ' GetAll Custom Lists
                ' GetAll
                ' Get Custom list by id

                Dim listid As String = rawurl.Replace("/customlists", "")

                ' "/customlists?list=abc" leaves "abc", and a bare "/customlists" leaves "", which
                ' selects the list of all lists.
                listid = listid.Replace("?list=", "")

                If listid <> "" Then

                    ' Only admins get every advertised source; "soundcard" below is returned to
                    ' any caller.
                    If listid = "allsources" Then

                        If checkIsLoggedInandAdmin(extendedCookie) Then

                            buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_deviceadvdsrc(False))

                        Else

                            response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)

                        End If

                    ElseIf listid = "soundcard" Then

                        buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_soundcard(False))

                    Else

                        ' ======================================================================================================================
                        ' // Get specific Custom List - Returns the list as JSON
                        ' ======================================================================================================================

                        Dim LiteColl As LiteCollection(Of RPList) = db.GetCollection(Of RPList)("customlists")
                        LiteColl.EnsureIndex(Function(x) x._guid)

                        ' Lists are matched by their _guid, and the first match is used.
                        Dim results As IEnumerable(Of RPList) = LiteColl.Find(Function(x) x._guid.Equals(listid))
                        If results.Count < 1 Then

                            buffer = System.Text.Encoding.UTF8.GetBytes("Error - List not found")
                            response.listenerResponse.StatusCode = 400

                        Else

                            Dim customList As RPList = results.ElementAtOrDefault(0)


                            ' The user is found from the session, and failing that from its AD
                            ' group, so that the list's AllowedUsers can be checked.
                            Dim listUser As rpuser = Utils.getUserFromSessionID(db, extendedCookie)
                            If listUser Is Nothing Then
                                listUser = Utils.getAdGroupFromSessionID(db, extendedCookie)
                            End If

                            ' Check user permissions for the custom list
                            If customList.AllowedUsers.Count > 0 Then
                                ' Not binds tighter than And, and And tighter than OrElse. Access
                                ' is refused with no user, or when a non-admin is not in
                                ' AllowedUsers; admins see every list, and an empty AllowedUsers
                                ' admits anyone.
                                If listUser Is Nothing OrElse Not customList.AllowedUsers.Contains(listUser._guid) And listUser.isAdmin = False Then
                                    ' A refused request gets no JSON: rawurl "login.html" leaves
                                    ' buffer empty, and the lookup after the branches serves the
                                    ' login page resource.
                                    rawurl = "login.html"
                                End If
                            End If


                            ' Return custom list as JSON
                            Dim jstring = JsonConvert.SerializeObject(customList, Formatting.Indented, New JsonSerializerSettings With {.ContractResolver = New IgnoreGuidsResolver(),
                                                                  .Error = Sub(serializer, err)
                                                                               err.ErrorContext.Handled = True
                                                                           End Sub})


                            If rawurl <> "login.html" Then buffer = System.Text.Encoding.UTF8.GetBytes(jstring)

                        End If

                    End If

                Else

                    ' The list of all lists needs a login. Federated lists are merged in through
                    ' the same blocking call as /getsources, and the local JSON is kept if that
                    ' call fails.
                    If checkIsLoggedIn(extendedCookie) = True Then

                        ' ======================================================================================================================
                        ' // Get all Custom Lists - Returns JSON array of lists for dashboard widget
                        ' ======================================================================================================================


                        Dim customLists As IEnumerable(Of RPList) = db.GetCollection(Of RPList)("customlists").Find(Query.All(Query.Descending))
                        Dim jstring = JsonConvert.SerializeObject(customLists, Formatting.Indented, New JsonSerializerSettings With {.ContractResolver = New IgnoreGuidsResolver(),
                                                                  .Error = Sub(serializer, err)
                                                                               err.ErrorContext.Handled = True
                                                                           End Sub})

                        ' Aggregate with federation if enabled
                        If federationManager IsNot Nothing Then
                            Try
                                jstring = federationManager.GetAggregatedCustomListsAsync(jstring).Result
                            Catch ex As Exception
                                logger.Error("[Federation] Error aggregating custom lists: " & ex.Message)
                            End Try
                        End If

                        buffer = System.Text.Encoding.UTF8.GetBytes(jstring)


                    Else

                        response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                    End If


                End If


            ElseIf rawurl.StartsWith("/srcname") Then


                ' Needs both a login and a valid licence. The body always comes from
                ' buildJsonArray_currentsource with the src and name query values, whether or not
                ' a terminal advertises that source.
                If checkIsLoggedIn(extendedCookie) = True Then


                    If RemotePlayServer.EPLicence.isValid Then
                        Dim matched As Boolean = False
                        rawurl = rawurl.Replace("/srcname?", "")
                        Dim sourceIp As String = request.QueryString("src")
                        For Each term In advd._Terminals

                            If term.Value.Sources.Where(Function(kvp) kvp.Key.Equals(System.Net.IPAddress.Parse(sourceIp))).Any() = True Then

                                Try

                                    matched = True
                                    buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_currentsource(request.QueryString("src"), request.QueryString("name")))

                                    Exit For

                                Catch ex As Exception

                                    Exit For

                                End Try

                            End If
                        Next

                        If matched = False Then

                            buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_currentsource(request.QueryString("src"), request.QueryString("name")))

                        End If

                    Else

                        buffer = Encoding.UTF8.GetBytes("Licence Not Valid")
                        response.listenerResponse.StatusCode = 400

                    End If


                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)

                End If


            ElseIf rawurl.StartsWith("/leavesrc") Then

                If checkIsLoggedIn(extendedCookie) = True Then
                    ' "/leavesrc?src=X" leaves "X". Every listener whose current source is X is
                    ' dropped. The loop runs backwards so it stays valid if DropSource removes
                    ' entries from LameList.
                    rawurl = rawurl.Replace("/leavesrc?src=", "")
                    For i = LameList.Count - 1 To 0 Step -1
                        If LameList(i).currentsource = rawurl Then
                            LameList(i).DropSource()
                        End If
                    Next

                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                End If

            ElseIf rawurl.StartsWith("/soundcard") Then

                ' The query is read by position, not by name: "/soundcard?src=A&guid=B&bitrate=C"
                ' splits into "src=A", "guid=B", "bitrate=C".
                If RemotePlayServer.EPLicence.isValid Then

                    rawurl = rawurl.Replace("/soundcard?", "")


                    Dim queryParts As String() = Split(rawurl, "&")
                    ' Too few parts throw inside this Try. The empty Catch then lets the request
                    ' fall through to the lookup after the branches with the query as its name.
                    Try

                        extendedCookie.guid = queryParts(1).Replace("guid=", "")

                        ' The first listener already on the same source is disposed and removed
                        ' before the new one is added.
                        Dim tmplame As Mp3Listener = LameList.Find(Function(x) x.currentsource = queryParts(0).Replace("src=", ""))

                        If tmplame IsNot Nothing Then

                            tmplame.Dispose()
                            LameList.Remove(tmplame)

                        End If

                        ' The issue with icy and buffering is that the metadata information does not change. If it stays the same 
                        ' javascript players shift this on the next line as it reads the metadata information.

                        ' The only way to get it working correctly is to get the player to ignow icy
                        WriteIcy(queryParts(1).Replace("guid=", ""), response.listenerResponse)

                        ' Stream till it drops

                        ' Use this command to flush the headers
                        Utils.GetBaseStream(response.listenerResponse).Flush()

                        'Here we add the user to the encoder queue

                        Dim lame As New Mp3Listener(response, New WaveFormat(48000, 16, 2), LAMEPreset.V9, queryParts(0).Replace("src=", ""), extendedCookie, settings, LameList, queryParts(2).Replace("bitrate=", ""), True)
                        LameList.Add(lame)
                        ' The connection is the writer's until the listener goes: websocket-sharp would end it when this returns
                        lame.Done.WaitOne()
                        ' Returning skips the shared ending: the listener has already written and
                        ' owns the response.
                        Return

                    Catch ex As Exception


                    End Try


                Else

                    buffer = Encoding.UTF8.GetBytes("Licence Not Valid")
                    response.listenerResponse.StatusCode = 400

                End If


            ElseIf rawurl.Contains("wavesoundcard") Then

                ' Uses the same positional query as /soundcard, but only src and guid. The
                ' WaveListener is not added to LameList, so /leavesrc does not reach it.
                If RemotePlayServer.EPLicence.isValid Then

                    rawurl = rawurl.Replace("/wavesoundcard?", "")


                    Dim queryParts As String() = Split(rawurl, "&")


                    Try

                        extendedCookie.guid = queryParts(1).Replace("guid=", "")

                        Dim tmplame As Mp3Listener = LameList.Find(Function(x) x.currentsource = queryParts(0).Replace("src=", ""))

                        If tmplame IsNot Nothing Then

                            tmplame.Dispose()
                            LameList.Remove(tmplame)

                        End If
                        WriteWave(queryParts(1).Replace("guid=", ""), response.listenerResponse)
                        ' Stream till it drops

                        ' Use this command to flush the headers
                        Utils.GetBaseStream(response.listenerResponse).Flush()

                        Dim writer As New WaveListener(response, New WaveFormat(48000, 16, 2), queryParts(0).Replace("src=", ""), extendedCookie, settings, True)
                        writer.Done.WaitOne()
                        ' As with the MP3 stream, the request ends here once the writer signals
                        ' Done.
                        Return
                    Catch ex As Exception


                    End Try


                Else

                    buffer = Encoding.UTF8.GetBytes("Licence Not Valid")
                    response.listenerResponse.StatusCode = 400

                End If

            ElseIf rawurl.StartsWith("/src") Then


                If RemotePlayServer.EPLicence.isValid Then


                    Dim listFound As Boolean = False


                    ' A source may only be streamed if it is in a custom list that has no user restriction
                    rawurl = rawurl.Replace("/src?", "")


                    ' A source is streamed only if some custom list containing its id has no
                    ' AllowedUsers. Otherwise nothing is written, and the request falls through to
                    ' the lookup after the branches.
                    Dim queryParts As String() = Split(rawurl, "&")
                    Try

                        Dim customLists As LiteCollection(Of RPList) = db.GetCollection(Of RPList)("customlists")
                        customLists.EnsureIndex(Function(x) x._guid)


                        Dim srcid As String = queryParts(0).Replace("src=", "")
                        Dim listsWithSource As IEnumerable(Of RPList) = customLists.Find(Function(x) x.TreeList.Contains(srcid))
                        For g = 0 To listsWithSource.Count - 1


                            If listsWithSource.ElementAtOrDefault(g).AllowedUsers.Count = 0 Then


                                listFound = True

                                Exit For


                            End If


                        Next


                        If listFound Then


                            extendedCookie.guid = queryParts(1).Replace("guid=", "")

                            Dim tmplame As Mp3Listener = LameList.Find(Function(x) x.currentsource = queryParts(0).Replace("src=", ""))

                            If tmplame IsNot Nothing Then

                                tmplame.Dispose()
                                LameList.Remove(tmplame)

                            End If

                            ' The issue with icy and buffering is that the metadata information does not change. If it stays the same 
                            ' javascript players shift this on the next line as it reads the metadata information.


                            ' The only way to get it working correctly is to get the player to ignow icy
                            WriteIcy(queryParts(1).Replace("guid=", ""), response.listenerResponse)

                            ' Stream till it drops

                            ' Use this command to flush the headers
                            Utils.GetBaseStream(response.listenerResponse).Flush()

                            'Here we add the user to the encoder queue

                            Dim lame As New Mp3Listener(response, New WaveFormat(48000, 16, 2), LAMEPreset.V9, queryParts(0).Replace("src=", ""), extendedCookie, settings, LameList, queryParts(2).Replace("bitrate=", ""), False)
                            LameList.Add(lame)
                            ' The connection is the writer's until the listener goes: websocket-sharp would end it when this returns
                            lame.Done.WaitOne()
                            Return

                        End If


                    Catch ex As Exception


                    End Try

                Else

                    buffer = Encoding.UTF8.GetBytes("Licence Not Valid")
                    response.listenerResponse.StatusCode = 400

                End If

            ElseIf rawurl.StartsWith("/quality") Then

                If RemotePlayServer.EPLicence.isValid Then

                    ' Splitting the whole rawurl puts the path in part 0, so the URL needs at
                    ' least three &-separated parts: "/quality?src=A&quality=5&guid=G" gives
                    ' quality "5" and guid "G".
                    Dim queryParts = Split(rawurl, "&")


                    UpdateEncoderQuality(queryParts(1).Replace("quality=", ""), queryParts(2).Replace("guid=", ""))


                    buffer = System.Text.Encoding.UTF8.GetBytes("Encoder updated")
                    response.listenerResponse.StatusCode = 200

                Else

                    buffer = System.Text.Encoding.UTF8.GetBytes("Licence not Valid")
                    response.listenerResponse.StatusCode = 400


                End If


            ElseIf rawurl.StartsWith("/bitrate") Then

                If RemotePlayServer.EPLicence.isValid Then

                    Dim queryParts = Split(rawurl, "&")


                    ' Uses the same positional layout as /quality, with bitrate in part 1 and guid
                    ' in part 2.
                    UpdateEncoderBitrate(queryParts(1).Replace("bitrate=", ""), queryParts(2).Replace("guid=", ""))

                    buffer = System.Text.Encoding.UTF8.GetBytes("Encoder updated")
                    response.listenerResponse.StatusCode = 200


                Else

                    buffer = System.Text.Encoding.UTF8.GetBytes("Licence not Valid")
                    response.listenerResponse.StatusCode = 400


                End If


            ElseIf rawurl.StartsWith("/licence") Then

                ' The licence object is serialized with default settings.
                Dim jstring = JsonConvert.SerializeObject(RemotePlayServer.EPLicence.tlli.MyLicense)

                buffer = System.Text.Encoding.UTF8.GetBytes(jstring)

            ElseIf rawurl.StartsWith("/settings") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then

                    rawurl = "views/settings.html"

                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)
                    ' The Location header is set a second time, to the same login URL.
                    response.listenerResponse.RedirectLocation = New Uri(request.Url, "/login.html").ToString


                End If


            ElseIf rawurl.StartsWith("/editor") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then

                    rawurl = "lists2.html"

                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                End If


            ElseIf rawurl.StartsWith("/loadusermodal") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then


                    rawurl = "userpanel2.html"

                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                End If


            ElseIf rawurl.StartsWith("/loaddevicebackupmodal") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then


                    rawurl = "devicebackup.html"

                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                End If

            ElseIf rawurl.StartsWith("/serversettings") Then

                ' The response body comes from buildJsonArray_serversettings, as in the branch
                ' above.
                buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_serversettings(extendedCookie))


            ElseIf rawurl.StartsWith("/connectedclients") Then

                If checkIsLoggedInandAdmin(extendedCookie) = True Then


                    buffer = System.Text.Encoding.UTF8.GetBytes(buildJsonArray_connectedClient())

                Else

                    response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)


                End If

            ElseIf rawurl = "/login.html" Or rawurl = "/" Then

                ' Here a user sending a cookie may exist but the password may have been changed

                If extendedCookie.cookieUser IsNot Nothing Then

                    ' A logged-in user gets the index page at once, with an explicit length, and
                    ' the request ends here.
                    If extendedCookie.isLoggedin = True Then

                        Dim userpanel As Byte() = System.Text.Encoding.UTF8.GetBytes(sendIndexPageLoggedIn(extendedCookie.user.Username, extendedCookie.user))
                        response.listenerResponse.ContentLength64 = userpanel.Length
                        response.listenerResponse.Close(userpanel, True)
                        Return

                    Else

                        ' For a cookie user who is not logged in, this sets a 302. The login form
                        ' below still becomes the body, because buffer is filled regardless.
                        response.listenerResponse.Redirect(New Uri(request.Url, "/login.html").ToString)

                    End If

                End If

                buffer = System.Text.Encoding.UTF8.GetBytes(sendLoginForm)

            End If


        End If


        ' A redirect to the login page is answered as it is, without looking for a file.
        If buffer Is Nothing AndAlso response.listenerResponse.StatusCode <> 302 Then

            ' Slashes become dots: "views/settings.html" is looked up as "views.settings.html".
            ' The content type comes from the second dot-separated part, and the extension checks
            ' below override it for known endings.
            Dim resourceName As String = rawurl.Replace("/", ".")
            Dim nameParts As String() = resourceName.Split(".")

            If GetEmbeddedResource(resourceName) IsNot Nothing Then

                buffer = ReadAllBytes(GetEmbeddedResource(resourceName))

                response.listenerResponse.ContentType = GetFileType(nameParts(1))


            Else

                ' The last path segment is the file name searched for: "/js/app.js" searches the
                ' www folder for "app.js", and the first hit is served.
                Dim urlParts() As String = rawurl.Split("/")
                ' Only the www folder beside the program is searched, not the folder with the database and settings.
                Dim files = Helpers.SearchForFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "www"), New String() {urlParts(urlParts.Count - 1)})


                If files.Count <> 0 Then

                    buffer = File.ReadAllBytes(files(0))

                    ' Add Content-Disposition header for large files
                    If buffer.Count > 5000000 Then
                        response.listenerResponse.AddHeader("Content-Disposition", "attachment; filename=" & urlParts(1) & "")
                    End If

                    response.listenerResponse.ContentType = GetFileType(files(0))


                Else


                    ' Nothing was found in resources or in www; the shared ending sends the 404
                    ' with an empty body.
                    response.listenerResponse.StatusCode = 404

                End If

            End If

        End If

        ' The checks run on rawurl after any rewrite, so a rewritten name decides the type. A URL
        ' with a query after its extension, such as "x.js?v=1", matches none of them and keeps its
        ' earlier type.
        If rawurl.EndsWith(".html") = True Then
            response.listenerResponse.ContentType = "text/html"
            response.listenerResponse.ContentEncoding = System.Text.Encoding.UTF8
        ElseIf rawurl.EndsWith(".js") = True Then
            response.listenerResponse.ContentType = "application/javascript"
            response.listenerResponse.ContentEncoding = System.Text.Encoding.UTF8
        ElseIf rawurl.EndsWith(".css") = True Then
            response.listenerResponse.ContentType = "text/css"
            response.listenerResponse.ContentEncoding = System.Text.Encoding.UTF8
        ElseIf rawurl.EndsWith(".woff") = True Then
            response.listenerResponse.ContentType = "font-woff"
        ElseIf rawurl.EndsWith(".woff2") = True Then
            response.listenerResponse.ContentType = "application/font-woff2"
        ElseIf rawurl.EndsWith(".ttf") = True Then
            response.listenerResponse.ContentType = "application/font-ttf"
        ElseIf rawurl.EndsWith(".svg") = True Then
            response.listenerResponse.ContentType = "application/font-svg"
        End If


        ' A redirect, a refusal or a missing file leaves no body; the headers still have to go out.
        If buffer Is Nothing Then buffer = New Byte() {}
        response.listenerResponse.ContentLength64 = buffer.Length
        ' Close with True sends the body synchronously and ends the connection.
        response.listenerResponse.Close(buffer, True)

    End Sub

End Class
End Namespace
