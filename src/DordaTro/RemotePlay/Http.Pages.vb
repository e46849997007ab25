' Builds the web server's HTML pages and raw HTTP responses, and checks logins and group
' membership against the directory service. The page builders load HTML templates and language
' JSON from the resource assembly through GetEmbeddedResource. They then edit the document with
' HtmlAgilityPack according to the user's rights and licence, and return the markup as a string.
' The write and send helpers put a status line and headers straight onto a stream or writer,
' ending with a blank line, so a body may only be written after them. Option Compare Text makes
' every = string comparison in this file case-insensitive: a username of "Admin" matches "admin",
' and an extension of "CSS" matches "css".
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports WebSocketSharp.Net
Imports log4net
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Reflection
Imports System.ComponentModel
Imports MimeKit
Imports System.Security.Cryptography
Imports WebSocketSharp.Server
Imports System.DirectoryServices

Namespace DordaTro.RemotePlay
Partial Public Class Http

    ''' <summary>
    ''' Collects the names of the groups in the user's token. The passed searcher must find the
    ''' user, because calling GetDirectoryEntry on a Nothing result throws. Each group SID then
    ''' costs one extra search under the same search root, and SIDs that the search cannot resolve
    ''' are skipped silently.
    ''' </summary>
    Public Function GetADGroups(samSearcher As DirectorySearcher) As List(Of String)
        logger.Info("Retrieving AD groups...")
        Dim adGroups As New List(Of String)()
        Dim userEntry As DirectoryEntry = samSearcher.FindOne().GetDirectoryEntry()

        ' tokenGroups is a constructed attribute, so it is not loaded with the entry and has to be
        ' requested explicitly before it can be read.
        userEntry.RefreshCache(New String() {"tokenGroups"})
        For Each groupSid As Byte() In userEntry.Properties("tokenGroups")
            ' The attribute holds binary SIDs; the trailing 0 is the byte offset. Converting each
            ' one yields the string form that an objectSid filter accepts.
            Dim sid As New System.Security.Principal.SecurityIdentifier(groupSid, 0)
            Dim groupSearcher As New DirectorySearcher()
            groupSearcher.SearchRoot = samSearcher.SearchRoot
            groupSearcher.Filter = "(objectSid=" & sid.Value & ")"
            groupSearcher.PropertiesToLoad.Add("name")
            Dim groupResult As SearchResult = groupSearcher.FindOne()
            If groupResult IsNot Nothing Then
                ' A group is added under the first value of its name property, so the list holds
                ' display names rather than SIDs.
                adGroups.Add(CStr(groupResult.Properties("name")(0)))
            End If
        Next

        logger.Info($"{adGroups.Count} AD groups retrieved.")
        Return adGroups
    End Function

    ''' <summary>
    ''' Checks the credentials by binding to the directory with them. Callers read an empty string
    ''' as success and any other text as the failure reason.
    ''' </summary>
    Function AuthenticateUser(path As String, user As String, pass As String) As String
        logger.Info("Attempting user " & user & " authentication...")
        Try
            Dim fqdn As String = GetFQDN(path)

            Dim entry As New DirectoryEntry("LDAP://" & fqdn, user, pass, AuthenticationTypes.Secure)

            Dim search As New DirectorySearcher(entry)
            ' Constructing a DirectoryEntry does not contact the server; this search forces the
            ' authenticated bind, and bad credentials surface here as an exception.
            Dim result As SearchResult = search.FindOne()
            logger.Info("User authentication successful.")
            Return ""
        Catch ex As Exception
            logger.Error($"Authentication failed with error: {ex.Message}")
            Return ex.Message
        End Try
    End Function

    ' Helper function to safely get translations from JSON
    Public Function GetTranslation(translations As JObject, key As String, defaultValue As String) As String
        ' translations is Nothing when the language file failed to load, so every lookup then
        ' falls back to the built-in English default.
        If translations Is Nothing Then Return defaultValue
        ' SelectToken takes a JSON path: a plain key reads a top-level property, and a dotted key
        ' reaches nested objects. A missing or empty value yields the default.
        Dim token As JToken = translations.SelectToken(key)
        If token IsNot Nothing AndAlso Not String.IsNullOrEmpty(token.ToString()) Then
            Return token.ToString()
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Builds the logged-in main page. When no user is passed, it is resolved from the username
    ''' through getUserFromCookie. A language file that fails to load is only written to the
    ''' console, and the page is still built with default texts.
    ''' </summary>
    Public Function sendIndexPageLoggedIn(username As String, Optional user As rpuser = Nothing) As String
        If user Is Nothing Then
            user = getUserFromCookie(username)
        End If

        Dim jsonObject As JObject = Nothing

        Try
            ' Locate the embedded resource
            Dim langStream As Stream = GetEmbeddedResource(".lang." & RpServer.settings.language & ".json")

            ' GetEmbeddedResource returns Nothing both when the resource is absent and when
            ' loading fails, so both cases end up here.
            If langStream IsNot Nothing Then
                Using reader As New StreamReader(langStream, Encoding.UTF8)
                    Dim jsonContent As String = reader.ReadToEnd()

                    If Not String.IsNullOrEmpty(jsonContent) Then
                        jsonObject = JObject.Parse(jsonContent)
                    Else
                        Console.WriteLine("The language JSON file is empty.")
                    End If
                End Using
            Else
                Console.WriteLine("The language JSON file could not be found.")
            End If
        Catch ex As JsonException
            ' Handle JSON parsing errors
            Console.WriteLine("Error parsing the language JSON file: " & ex.Message)
        Catch ex As Exception
            ' Handle unexpected errors
            Console.WriteLine("An unexpected error occurred: " & ex.Message)
        End Try

        Dim doc As New HtmlDocument()
        doc.Load(GetEmbeddedResource(".index.html"))

        ' Add in the logout button
        Dim link As HtmlNode = doc.DocumentNode.SelectSingleNode("//a[@id='logout']")
        ' The username is HTML-encoded before it is inserted as markup; the translated logout text
        ' is inserted as it stands.
        link.InnerHtml = $"<i class=""fa fa-sign-out"" aria-hidden=""true"" style=""font-size: ""></i><span data-i18n=""logout"" id=""logout_text""> {GetTranslation(jsonObject, "logout", "Logout")} | {System.Net.WebUtility.HtmlEncode(user.Username)}</span>"

        ' Non-admins lose the settings, list, user and device editors from the menu.
        If Not user.isAdmin Then
            ' Remove some menu functions as the user doesn't have admin rights
            link = doc.DocumentNode.SelectSingleNode("//a[@id='menu_settings']")
            link.Remove()
            link = doc.DocumentNode.SelectSingleNode("//a[@id='menu_listeditor']")
            link.Remove()
            link = doc.DocumentNode.SelectSingleNode("//a[@id='menu_usereditor']")
            link.Remove()
            link = doc.DocumentNode.SelectSingleNode("//a[@id='menu_deviceeditor']")
            link.Remove()
        Else
            ' Admins without device management, or without a valid licence, lose the device editor
            ' and both device panels.
            If EPLicence.DeviceMgmt = False Or EPLicence.isValid = False Then
                link = doc.DocumentNode.SelectSingleNode("//a[@id='menu_deviceeditor']")
                link.Remove()
                link = doc.DocumentNode.SelectSingleNode("//div[@id='devicemanagementpanel']")
                link.Remove()
                link = doc.DocumentNode.SelectSingleNode("//div[@id='devicebackuppanel']")
                link.Remove()
            End If

            ' Add in the all sources option
            link = doc.DocumentNode.SelectSingleNode("//div[@class='src dropdown-container']")
            ' Only admins get the all-sources entry, appended to the same source dropdown that the
            ' custom lists fill below.
            Dim anchorNode As HtmlNode = HtmlNode.CreateNode("<a data-guid=""allsources"" class=""customlist""><i class=""fa fa-music"" aria-hidden=""true""></i><span data-i18n=""allSources""> All Sources</span></a>")
            link.AppendChild(anchorNode)
        End If

        ' This check is independent of admin rights, so an admin with localSources set gets both
        ' the all-sources and the soundcard entries.
        If user.localSources Then
            ' Add in the local sources option
            link = doc.DocumentNode.SelectSingleNode("//div[@class='src dropdown-container']")
            Dim anchorNode As HtmlNode = HtmlNode.CreateNode("<a data-guid=""soundcard"" class=""customlist""><i class=""fa fa-music"" aria-hidden=""true""></i><span data-i18n=""localSources"">Local Sources</span></a>")
            link.AppendChild(anchorNode)
        End If

        ' Add in the custom lists
        'Load up the custom lists used by the players
        Dim customlists = db.GetCollection(Of RPList)("customlists").FindAll()
        Dim lists = customlists.OrderBy(Of String)(Function(x) x.ListName)
        link = doc.DocumentNode.SelectSingleNode("//div[@class='src dropdown-container']")
        ' Each list is appended in ListName order. Both the guid and the name are HTML-encoded
        ' because they come from stored data.
        For t As Integer = 0 To lists.Count - 1
            Dim anchorNode As HtmlNode = HtmlNode.CreateNode("<a data-guid=""" & System.Net.WebUtility.HtmlEncode(lists(t)._guid) & """ class=""customlist""><i class=""fa fa-music"" aria-hidden=""true""></i> " & System.Net.WebUtility.HtmlEncode(lists(t).ListName) & "</a>")
            ' This compares the username, not isAdmin. A user flagged as admin under another name
            ' still sees only the lists whose AllowedUsers contains their _guid.
            If user.Username = "admin" Then
                link.AppendChild(anchorNode)
            Else
                If lists(t).AllowedUsers.Contains(user._guid) Then
                    link.AppendChild(anchorNode)
                End If
            End If
        Next

        Dim presets As JArray
        ' JArray.Parse runs outside any Try, so stored presets that are not valid JSON make the
        ' whole page build throw.
        If Not user.presets = "" Then
            presets = JArray.Parse(user.presets)
        End If

        ' Only the markup is returned; the caller must write the HTTP headers.
        Return doc.DocumentNode.OuterHtml
    End Function

    ''' <summary>
    ''' Decodes the image and draws it scaled into the given box, in XGraphics units. Invalid base64
    ''' throws a FormatException before anything is drawn. The memory stream stays open until the
    ''' draw call has finished.
    ''' </summary>
    Sub DrawImageFromBase64(gfx As PdfSharp.Drawing.XGraphics, base64String As String, x As Double, y As Double, width As Double, height As Double)
        ' Convert the base64 string to a byte array
        Dim imageBytes() As Byte = Convert.FromBase64String(base64String)

        ' Create a MemoryStream from the byte array
        Using ms As New MemoryStream(imageBytes)
            ' Create an XImage from the MemoryStream
            Dim img As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(ms)

            ' Draw the image on the canvas
            gfx.DrawImage(img, x, y, width, height)
        End Using
    End Sub

    Public Shared Function GetEmbeddedResource(file As String) As Stream
        Try
            If Not file.StartsWith(".") Then file = "." & file
            ' Any failure while loading the assembly is swallowed and turns into Nothing, the same
            ' result as a resource name that does not exist.
            Return [Assembly].Load("WebserverResources").GetManifestResourceStream("WebserverResources.www" & file)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Renders the login page with the given error placed in the error-message div as markup. The
    ''' form's class is replaced so the page can show its error styling. Missing elements only
    ''' produce warnings, but any exception is logged and then rethrown.
    ''' </summary>
    Function sendLoginFormError(sw As Stream, [error] As String) As String
        Try
            logger.Info("Loading login form for error display...")

            ' Load the HTML document
            Dim doc As New HtmlDocument()
            Dim _file As String = AppDomain.CurrentDomain.BaseDirectory & "\login.html"
            logger.Info($"Loading HTML document from: {_file}")
            doc.Load(GetEmbeddedResource(".login.html"))

            ' Modify the HTML document
            Dim link As HtmlNode = doc.DocumentNode.SelectSingleNode("//div[@id='error-message']")
            If link IsNot Nothing Then
                logger.Info("Setting error message in HTML document.")
                link.InnerHtml = [error]
            Else
                logger.Warn("Failed to find the 'error-message' div in HTML document.")
            End If

            link = doc.DocumentNode.SelectSingleNode("//form[@id='frmLogin']")
            If link IsNot Nothing AndAlso link.Attributes("Class") IsNot Nothing Then
                logger.Info("Modifying class attribute of the 'frmLogin' form.")
                ' This overwrites the whole class value, so any other classes on the form are
                ' dropped.
                link.Attributes("Class").Value = "login-form ahashakeheartache"
            Else
                logger.Warn("Failed to find the 'frmLogin' form or its 'Class' attribute in HTML document.")
            End If

            If Not settings.allowGuestLogin Then
                Dim guestLink As HtmlNode = doc.DocumentNode.SelectSingleNode("//button[@id='guestlogin']")
                If guestLink IsNot Nothing Then
                    ' The guest button is hidden with an inline style rather than removed, so it
                    ' stays in the markup.
                    guestLink.Attributes.Add("style", "display:none;")
                    logger.Info("Guest login button is now hidden.")
                Else
                    logger.Warn("Failed to find the guest login button in HTML document.")
                End If
            End If

            Return doc.DocumentNode.OuterHtml
        Catch ex As Exception
            logger.Error($"An error occurred while processing the login form: {ex.Message}")
            ' A bare Throw keeps the original stack trace.
            Throw ' Rethrow the exception after logging it
        End Try
    End Function

    ''' <summary>
    ''' Does the same as sendLoginFormError, without the error text and the form class change.
    ''' </summary>
    Function sendLoginForm() As String
        Try
            logger.Info("Loading login form for error display...")

            ' Load the HTML document
            Dim doc As New HtmlDocument()
            doc.Load(GetEmbeddedResource(".login.html"))

            If Not settings.allowGuestLogin Then
                Dim guestLink As HtmlNode = doc.DocumentNode.SelectSingleNode("//button[@id='guestlogin']")
                If guestLink IsNot Nothing Then
                    guestLink.Attributes.Add("style", "display:none;")
                    logger.Info("Guest login button is now hidden.")
                Else
                    logger.Warn("Failed to find the guest login button in HTML document.")
                End If
            End If

            Return doc.DocumentNode.OuterHtml
        Catch ex As Exception
            logger.Error($"An error occurred while processing the login form: {ex.Message}")
            Throw ' Rethrow the exception after logging it
        End Try
    End Function

    ''' <summary>
    ''' Writes a 301 header block that ends with a blank line. Line endings follow the writer's
    ''' NewLine setting, and an empty content type falls back to text/html.
    ''' </summary>
    Public Sub writeRedirect(outputStream As StreamWriter, location As String, Optional content_type As String = "text/html")
        'First line to write is the http response
        If content_type = "" Then content_type = "text/html"
        outputStream.WriteLine("HTTP/1.1 301 Moved Permanently")
        outputStream.WriteLine("Location: " & location)
        outputStream.WriteLine("Content-Type: " & content_type)
        outputStream.WriteLine("Connection: close")
        'Write the blank line to signify the end of the HTTP response
        outputStream.WriteLine("")
        ' The flush sends the headers before any body that the caller writes next through the same
        ' writer.
        outputStream.Flush()
    End Sub

    Public Sub writeSuccess(outputStream As StreamWriter, Optional content_type As String = "text/html")
        'First line to write is the http response
        If content_type = "" Then content_type = "text/html"
        outputStream.WriteLine("HTTP/1.0 200 OK")
        outputStream.WriteLine("Content-Type: " & content_type)
        outputStream.WriteLine("Connection: close")
        'Write the blank line to signify the end of the HTTP response
        outputStream.WriteLine("")
        outputStream.Flush()
    End Sub

    ''' <summary>
    ''' The Stream overload encodes each header line as UTF-8 with an explicit CRLF, so it does not
    ''' depend on a writer's newline setting.
    ''' </summary>
    Public Sub writeSuccess(outputStream As Stream, Optional content_type As String = "text/html")
        'First line to write is the http response
        If content_type = "" Then content_type = "text/html"
        ' The byte count comes from encoding the same string a second time, so it always matches
        ' the array that was written.
        outputStream.Write(System.Text.Encoding.UTF8.GetBytes("HTTP/1.0 200 OK" & vbCrLf), 0, System.Text.UTF8Encoding.UTF8.GetBytes("HTTP/1.0 200 OK" & vbCrLf).Count)
        outputStream.Write(System.Text.Encoding.UTF8.GetBytes("Content-Type: " & content_type & vbCrLf), 0, System.Text.UTF8Encoding.UTF8.GetBytes("Content-Type: " & content_type & vbCrLf).Count)
        outputStream.Write(System.Text.Encoding.UTF8.GetBytes("Connection: close" & vbCrLf), 0, System.Text.UTF8Encoding.UTF8.GetBytes("Connection: close" & vbCrLf).Count)
        'Write the blank line to signify the end of the HTTP response
        outputStream.Write(System.Text.Encoding.UTF8.GetBytes(vbCrLf), 0, System.Text.UTF8Encoding.UTF8.GetBytes(vbCrLf).Count)
        outputStream.Flush()
    End Sub

    ''' <summary>
    ''' Ends the text with a bare LF rather than CRLF and does not flush.
    ''' </summary>
    Public Sub Writeline(sw As Stream, str As String)
        Dim html As Byte() = System.Text.Encoding.UTF8.GetBytes(str & vbLf)
        sw.Write(html, 0, html.Length)
    End Sub

    ''' <summary>
    ''' Writes the status line and streaming audio headers for one stream straight to the base
    ''' stream, with the guid echoed in the rp-guid header. After the terminating blank line, the
    ''' caller writes audio bytes to the same stream.
    ''' </summary>
    Public Sub WriteIcy(guid As String, web As WebSocketSharp.Net.HttpListenerResponse)
        ' Headers are written to the underlying base stream, outside the response object's own
        ' header handling.
        Dim sw As Stream = Utils.GetBaseStream(web)
        Writeline(sw, "HTTP/1.1 200 OK")
        Writeline(sw, "Access-Control-Allow-Origin: *")
        Writeline(sw, "Content-Type: audio/mpeg")
        Writeline(sw, "rp-guid: " & guid)
        Writeline(sw, "icy-br: 8")
        Writeline(sw, "ice-audio-info: bitrate=8;samplerate=48000;channels=2")
        Writeline(sw, "icy-description: MP3 8 Kbps")
        Writeline(sw, "icy-genre: ProfanityDelayService")
        Writeline(sw, "icy-name: ProfanityDelayService")
        Writeline(sw, "icy-pub: 1")
        Writeline(sw, "icy-url: http://www.streamvendor.example")
        Writeline(sw, "Transfer-Encoding: identity")
        Writeline(sw, "Connection: keep-alive")
        ' The empty line ends the header block; whatever is written next is body.
        Writeline(sw, "")
    End Sub

    ''' <summary>
    ''' Does the same as WriteIcy for a WAV stream, with a fixed set of headers and no guid.
    ''' </summary>
    Public Sub WriteWave(guid As String, web As WebSocketSharp.Net.HttpListenerResponse)
        Dim sw As Stream = Utils.GetBaseStream(web)
        Writeline(sw, "HTTP/1.1 200 OK")
        Writeline(sw, "Access-Control-Allow-Origin: *")
        Writeline(sw, "Content-Type: audio/x-wav")
        Writeline(sw, "Transfer-Encoding: identity")
        Writeline(sw, "Accepts-Ranges: bytes")
        Writeline(sw, "Content-Length: 999999999999999999999999999")
        Writeline(sw, "Connection: keep-alive")
        Writeline(sw, "")
    End Sub

    ''' <summary>
    ''' Writes body text only, for callers that have already sent headers. This writer overload
    ''' appends a newline; the contenttype argument is not read.
    ''' </summary>
    Private Sub sendHttpStringNoHeader(sw As StreamWriter, str As String, Optional contenttype As String = "")
        sw.WriteLine(str)
        sw.Flush()
    End Sub

    ''' <summary>
    ''' This overload writes the raw UTF-8 bytes with no line terminator.
    ''' </summary>
    Private Sub sendHttpStringNoHeader(sw As Stream, str As String, Optional contenttype As String = "")
        Dim html As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
        sw.Write(html, 0, html.Length)
        sw.Flush()
    End Sub

    ''' <summary>
    ''' Sends a complete response: a 200 header block through writeSuccess, with an empty content
    ''' type meaning text/html, followed by the text and a newline.
    ''' </summary>
    Private Sub sendHttpString(sw As StreamWriter, str As String, Optional contenttype As String = "")
        'First line to write is the http response
        writeSuccess(sw, contenttype)
        sw.WriteLine(str)
        sw.Flush()
    End Sub

    ''' <summary>
    ''' The body is encoded before the headers are written; both go to the same stream.
    ''' </summary>
    Private Sub sendHttpString(sw As Stream, str As String, Optional contenttype As String = "")
        'First line to write is the http response
        Dim html As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
        writeSuccess(sw, contenttype)
        sw.Write(html, 0, html.Count)
        sw.Flush()
    End Sub

    ''' <summary>
    ''' Sends a 301 header block, then copies the file line by line as the body. The reader
    ''' parameter is passed ByVal, so reassigning it does not affect the caller's variable. Any
    ''' failure is swallowed.
    ''' </summary>
    Private Sub sendHttpFilewithRedirect(sw As StreamWriter, r As StreamReader, filetoopen As String, location As String, Optional contenttype As String = "")
        Dim line As String
        Try
            writeRedirect(sw, location, contenttype)
            r = File.OpenText(filetoopen)
            line = r.ReadLine()
            sw.WriteLine(line)
            While (line IsNot Nothing)
                line = r.ReadLine()
                sw.WriteLine(line)
            End While
            sw.Flush()
        Catch e As Exception
        Finally
            ' The ?. guards the case where OpenText failed and r is still the value that was
            ' passed in.
            r?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as sendHttpFilewithRedirect with a 200 status. The file is read as text, so it
    ''' suits text content.
    ''' </summary>
    Private Sub sendHttpFile(sw As StreamWriter, r As StreamReader, filetoopen As String, Optional contenttype As String = "")
        Dim line As String
        Try
            writeSuccess(sw, contenttype)

            ' Read the actual file
            r = File.OpenText(filetoopen)
            line = r.ReadLine()
            sw.WriteLine(line)
            While (line IsNot Nothing)
                line = r.ReadLine()
                sw.WriteLine(line)
            End While

            sw.Flush()
        Catch e As Exception
        Finally
            ' Close the file after reading, also when writing to the client failed
            r?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Expects a bare extension without a dot. Through Option Compare Text, "JS" also matches; any
    ''' other extension gets "text".
    ''' </summary>
    Public Function GetFileType(filepath As String) As String
        If filepath = "js" Then Return "text/javascript; charset=UTF-8"
        If filepath = "css" Then Return "text/css"
        Return "text"
    End Function

End Class
End Namespace
