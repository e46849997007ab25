Imports System.Net
Imports Xunit

''' <summary>PostServer's users, bob with local sources, and two lists: one bob is ticked in, one he is not.</summary>
Public Class WebPagesServer
    Inherits PostServer

    Sub New()
        ' bob comes from the users that PostServer seeds. The change below starts from his stored
        ' record.
        Dim bob = Db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals("bob"))
        bob.localSources = True
        ' Update writes the flag back to the database. Without it, only this in-memory copy would
        ' carry localSources and the pages would not see it.
        Db.GetCollection(Of rpuser)("users").Update(bob)
        Dim lists = Db.GetCollection(Of RPList)("customlists")
        ' AllowedUsers holds user _guid values. Studio A lists bob's, and Newsroom lists only an
        ' unrelated id, so a non-admin bob should see Studio A alone.
        lists.Insert(New RPList With {.ListName = "Studio A", .TreeList = "[]", .AllowedUsers = {bob._guid}})
        lists.Insert(New RPList With {.ListName = "Newsroom", .TreeList = "[]", .AllowedUsers = {"someone-else"}})
    End Sub
End Class

''' <summary>
''' The pages of the WebserverResources assembly as the real Http serves them on loopback.
''' </summary>
Public Class WebPagesTests
    Implements IClassFixture(Of WebPagesServer)
    ''' <summary>
    ''' xUnit builds one WebPagesServer for all tests in this class. Any setting a test changes must
    ''' therefore be put back before the test ends.
    ''' </summary>
    Private ReadOnly s As WebPagesServer

    Sub New(server As WebPagesServer)
        s = server
    End Sub

    ''' <summary>
    ''' The session, if given, goes out as the JSESSIONID cookie; with no session the request is
    ''' anonymous. DownloadData throws on an error status, so status checks go through s.Send
    ''' instead.
    ''' </summary>
    Private Function [Get](path As String, Optional session As String = Nothing) As String
        Using c As New WebClient()
            If session IsNot Nothing Then c.Headers.Add("Cookie", "JSESSIONID=" & session)
            Return System.Text.Encoding.UTF8.GetString(c.DownloadData("http://127.0.0.1:" & s.Port & path))
        End Using
    End Function

    ''' <summary>
    ''' The body is parsed into an HtmlAgilityPack tree so the tests can assert on elements by
    ''' XPath.
    ''' </summary>
    Private Function Page(path As String, Optional session As String = Nothing) As HtmlAgilityPack.HtmlDocument
        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.LoadHtml([Get](path, session))
        Return doc
    End Function

    <Fact>
    Public Sub LoginPageHasTheFormAndGuestButtonFollowsTheSetting()
        Dim doc = Page("/")
        ' The form must carry an id, some class attribute and method="post".
        Assert.NotNull(doc.DocumentNode.SelectSingleNode("//form[@id='frmLogin'][@class][@method='post']"))
        For Each field In {"member_name", "member_password", "remember"}
            Assert.NotNull(doc.DocumentNode.SelectSingleNode("//form[@id='frmLogin']//input[@name='" & field & "']"))
        Next
        Assert.NotNull(doc.DocumentNode.SelectSingleNode("//div[@id='error-message']"))
        ' While guest login is allowed, the button has no style attribute at all. The Nothing
        ' default makes a missing attribute compare equal to Nothing.
        Assert.Null(doc.DocumentNode.SelectSingleNode("//button[@id='guestlogin']").GetAttributeValue("style", CStr(Nothing)))
        ' This changes the shared fixture, and Finally restores it even when the assertion fails,
        ' so other tests keep seeing guest login enabled.
        s.Settings.allowGuestLogin = False
        Try
            Assert.Equal("display:none;", Page("/login.html").DocumentNode.SelectSingleNode("//button[@id='guestlogin']").GetAttributeValue("style", ""))
        Finally
            s.Settings.allowGuestLogin = True
        End Try
    End Sub

    <Fact>
    Public Sub AdminIndexHasMenusAllListsAndAllSourcesButNoDevicePanelsWithoutLicence()
        Dim doc = Page("/", s.AdminSession)
        For Each id In {"menu_settings", "menu_listeditor", "menu_usereditor"}
            Assert.NotNull(doc.DocumentNode.SelectSingleNode("//a[@id='" & id & "']"))
        Next
        Assert.Contains("Logout | admin", doc.DocumentNode.SelectSingleNode("//a[@id='logout']").InnerText)
        ' The licence stand-in refuses, so device management is taken out.
        Assert.Null(doc.DocumentNode.SelectSingleNode("//a[@id='menu_deviceeditor']"))
        Assert.Null(doc.DocumentNode.SelectSingleNode("//div[@id='devicemanagementpanel']"))
        Assert.Null(doc.DocumentNode.SelectSingleNode("//div[@id='devicebackuppanel']"))
        ' Admin sees every list whatever its AllowedUsers. The expected order puts All Sources
        ' first, then the lists by name.
        Dim lists = doc.DocumentNode.SelectNodes("//div[@class='src dropdown-container']/a").Select(Function(a) a.InnerText.Trim).ToList
        Assert.Equal({"All Sources", "Newsroom", "Studio A"}, lists)
        ' The page then reads the presets, which a user that never saved any has none of.
        Assert.Equal("[]", [Get]("/getuserpresets", s.AdminSession))
    End Sub

    <Fact>
    Public Sub NonAdminIndexLosesAdminMenusAndSeesOnlyItsLists()
        ' bob is not an admin, so every admin menu, the device editor included, must be absent.
        Dim doc = Page("/", s.UserSession)
        For Each id In {"menu_settings", "menu_listeditor", "menu_usereditor", "menu_deviceeditor"}
            Assert.Null(doc.DocumentNode.SelectSingleNode("//a[@id='" & id & "']"))
        Next
        Assert.Contains("Logout | bob", doc.DocumentNode.SelectSingleNode("//a[@id='logout']").InnerText)
        ' The entries are matched by data-guid rather than text. The first is "soundcard", which
        ' goes with the localSources flag the fixture set for bob; the second must be Studio A,
        ' the only list naming bob.
        Dim guids = doc.DocumentNode.SelectNodes("//div[@class='src dropdown-container']/a").Select(Function(a) a.GetAttributeValue("data-guid", "")).ToList
        Assert.Equal(2, guids.Count)
        Assert.Equal("soundcard", guids(0))
        Assert.Equal("Studio A", doc.DocumentNode.SelectSingleNode("//a[@data-guid='" & guids(1) & "']").InnerText.Trim)
    End Sub

    <Fact>
    Public Sub ScreensLanguageAndSmallResourcesAnswer()
        ' Each route rewrites its name to a resource (views/settings.html sits in a folder).
        For Each route In {"/settings", "/editor", "/loadusermodal", "/loaddevicebackupmodal", "/listeditor.html?id=1", "/remoteplaymini?src=239.192.0.1"}
            ' Every screen, whether reached by bare route, .html name or query string, must come
            ' back as a page that loads /app.js.
            Assert.Contains("<script src=""/app.js"">", [Get](route, s.AdminSession))
        Next
        Assert.Contains("function get(", [Get]("/app.js"))
        Assert.Equal("Logout", Newtonsoft.Json.Linq.JObject.Parse([Get]("/loadLanguage"))("logout").ToString)
        Assert.Contains("font-family", [Get]("/css?family=Lato:400"))
        Assert.Contains(".fa", [Get]("/fonts/fontello"))
        Assert.NotEmpty([Get]("/favicon.ico"))
        ' The program's own files beside it are no resources.
        Assert.Equal(404, s.Send("GET", "/Settings.xml").Status)
    End Sub

    <Fact>
    Public Sub OnlyTheServersOwnOriginIsAllowedCredentials()
        For Each origin In {"http://127.0.0.1:" & s.Port, "http://other.example"}
            Dim request = WebRequest.Create("http://127.0.0.1:" & s.Port & "/loadLanguage")
            request.Headers.Add("Origin", origin)
            Using response = request.GetResponse()
                ' The server's own origin is echoed back, while the foreign one gets no
                ' Access-Control-Allow-Origin header at all, which reads as Nothing.
                Assert.Equal(If(origin.EndsWith(".example"), Nothing, origin), response.Headers("Access-Control-Allow-Origin"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub AdminRoutesRedirectOthersToTheLoginPage()
        Dim request = DirectCast(WebRequest.Create("http://127.0.0.1:" & s.Port & "/settings"), HttpWebRequest)
        ' Redirects are not followed, so the 302 itself and its Location can be inspected instead
        ' of the login page it leads to.
        request.AllowAutoRedirect = False
        request.Headers.Add("Cookie", "JSESSIONID=" & s.UserSession)
        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Assert.Equal(HttpStatusCode.Redirect, response.StatusCode)
            ' The Location is absolute, built from the loopback address and the server's port.
            Assert.Equal("http://127.0.0.1:" & s.Port & "/login.html", response.Headers("Location"))
        End Using
    End Sub
End Class
