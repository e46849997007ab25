Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub StartCreatesTheFirstAdminServesHttpAndStops()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "rps-start-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.xml"), IO.Path.Combine(folder, "Settings.xml"))
        Dim service As New RemotePlayService()
        service.Start(folder)
        Try
            Dim admin = service.db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals("admin"))
            Assert.True(admin.isAdmin)
            Assert.Equal("admin", PasswordHash.Decode(admin.Password))
            Assert.False(EPLicence.isValid)
            Using client As New Net.WebClient()
                Assert.Equal(EPLicence.tlli.GetActualHardwareID, client.DownloadString("http://127.0.0.1:8080/hwid"))
                Assert.Equal("null", client.DownloadString("http://127.0.0.1:8080/licence"))
            End Using
        Finally
            service.Shutdown()
        End Try
        Assert.ThrowsAny(Of Net.WebException)(Function() New Net.WebClient().DownloadString("http://127.0.0.1:8080/hwid"))
    End Sub
End Class
