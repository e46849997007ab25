Imports Xunit

''' <summary>
''' Each test starts the whole service from a Settings.xml copy in a fresh folder, then shuts it
''' down.
''' </summary>
Public Class StartTests
    ''' <summary>The service started in a new folder with the test's Settings.xml (useSSL as given).</summary>
    Private Shared Function Started(useSsl As Boolean) As RemotePlayService
        ' A new folder per call keeps each start's database and generated files separate.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "rps-start-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim xml = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.xml"))
        ' Only the text "<useSSL>False<" is replaced, with the Boolean written out as True or
        ' False.
        IO.File.WriteAllText(IO.Path.Combine(folder, "Settings.xml"), xml.Replace("<useSSL>False<", "<useSSL>" & useSsl & "<"))
        Dim service As New RemotePlayService()
        service.Start(folder)
        Return service
    End Function

    <Fact>
    Public Sub StartCreatesTheFirstAdminServesHttpAndStops()
        Dim service = Started(False)
        Try
            Dim admin = service.db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals("admin"))
            Assert.True(admin.isAdmin)
            ' The first start stores an admin user whose password is "admin".
            Assert.Equal("admin", PasswordHash.Decode(admin.Password))
            Assert.False(EPLicence.isValid)
            Using client As New Net.WebClient()
                ' With no valid licence, /hwid still answers the machine's hardware id, and
                ' /licence answers null.
                Assert.Equal(EPLicence.tlli.GetActualHardwareID, client.DownloadString("http://127.0.0.1:8080/hwid"))
                Assert.Equal("null", client.DownloadString("http://127.0.0.1:8080/licence"))
            End Using
        Finally
            service.Shutdown()
        End Try
        ' After Shutdown nothing answers on the port, so the request throws.
        Assert.ThrowsAny(Of Net.WebException)(Function() New Net.WebClient().DownloadString("http://127.0.0.1:8080/hwid"))
    End Sub

    <Fact>
    Public Sub StartWithSslAndNoCertificateServesHttpsWithAGeneratedOne()
        Dim service = Started(True)
        Try
            Dim req = CType(Net.WebRequest.Create("https://127.0.0.1:8080/login.html"), Net.HttpWebRequest)
            ' Any server certificate is accepted, so the one the service made for itself passes.
            req.ServerCertificateValidationCallback = Function(sender, cert, chain, errors) True
            Using res = CType(req.GetResponse(), Net.HttpWebResponse)
                Assert.Equal(Net.HttpStatusCode.OK, res.StatusCode)
            End Using
        Finally
            service.Shutdown()
        End Try
    End Sub
End Class
