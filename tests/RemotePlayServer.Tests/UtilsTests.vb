Imports LiteDB
Imports Xunit

Public Class UtilsTests
    <Fact>
    Public Sub SessionLookupFindsTheUserInAnyCaseAndTheDirectoryGroupSeparately()
        ' The database lives in a memory stream, so every run starts empty and writes no file to
        ' disk.
        Using db As New LiteDatabase(New IO.MemoryStream())
            db.GetCollection(Of rpuser)("users").Insert(New rpuser With {.Username = "bob"})
            db.GetCollection(Of rpuser)("users").Insert(New rpuser With {.Username = "Studio", .adGroup = True, .isAdmin = True})
            ' The cookie stores "BOB" while the user record says "bob"; the lookup below still
            ' returns bob, so the name match must ignore case.
            db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "BOB", .SessionID = "s1"})
            ' No user named carol exists. Her cookie's adGroup names the record "Studio", which is
            ' flagged as a group and as admin. So her user lookup gives Nothing, while her group
            ' lookup gives that admin record.
            db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "carol", .SessionID = "s2", .adGroup = "Studio"})

            Assert.Equal("bob", Utils.getUserFromSessionID(db, "s1").Username)
            ' A cookie with no adGroup value yields no group.
            Assert.Null(Utils.getAdGroupFromSessionID(db, "s1"))
            Assert.Null(Utils.getUserFromSessionID(db, "s2"))
            Assert.True(Utils.getAdGroupFromSessionID(db, "s2").isAdmin)
            Assert.Null(Utils.getUserFromSessionID(db, "unknown"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyDottedAddressesCountAsSources()
        ' A bare number such as "3" must be refused as a source address.
        Assert.False(Utils.IsValidIPAddress("3"))
    End Sub

    <Fact>
    Public Sub MissingCertificateLoadsNothing()
        ' A certificate path that points to no file yields Nothing instead of throwing.
        Assert.Null(Utils.TryLoadCert(New RemoteServerSettings With {.sslcertpath = "missing.pfx"}))
    End Sub
End Class
