Imports Xunit

' The connections keep shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FileShareHandlerTests

    <Fact>
    Public Sub ShareIsRegisteredByNameAndKillTakesItOut()
        ' The same name is asked for twice, so the test can watch what the handler's share table
        ' holds under it; blank domain and site id are allowed for a HighQ share.
        Dim oShare As FileShare = FileShareHandler.GetDisconnectedFileShare("site.example", "", "reg", "HighQ", 2, "", "id", "secret")
        Assert.Same(oShare, FileShareHandler.FileShares("reg"))
        Assert.Equal("site.example", oShare.FileShareConnection.Hostname)

        ' Never signed in, so the second call signs in again, fails for want of a code and hands out a new share.
        Dim oAgain As FileShare = FileShareHandler.GetDisconnectedFileShare("site.example", "", "reg", "HighQ", 2, "", "id", "secret")
        Assert.NotSame(oShare, oAgain)
        Assert.Same(oAgain, FileShareHandler.FileShares("reg"))

        ' Kill must also drop the name from FileShares, or a later test asking for "reg" would get
        ' this share back.
        oAgain.Kill()
        Assert.False(FileShareHandler.FileShares.ContainsKey("reg"))
    End Sub

    <Fact>
    Public Sub SettingsComeBackEncryptedIntoAnotherShareAndReachItsConnection()
        ' Every setting is filled in on the first share so that each one can be copied to the
        ' second in encrypted form.
        Dim oFirst As FileShare = FileShareHandler.GetDisconnectedFileShare("acme", "dom", "enc1", "Citrix ShareFile", 1, "site", "id", "secret")
        oFirst.Username = "user"
        oFirst.Password = "p&ss"
        ' The encrypted value must differ from the plain hostname, or the copy below would prove
        ' nothing about decryption.
        Assert.NotEqual("acme", oFirst.EncryptedHostname)

        ' The second share starts with blank settings and a different kind and number, so any
        ' value its connection reports can only come from the encrypted strings set on it.
        Dim oSecond As FileShare = FileShareHandler.GetDisconnectedFileShare("", "", "enc2", "HighQ", 2, "", "", "")
        oSecond.EncryptedHostname = oFirst.EncryptedHostname
        oSecond.EncryptedUsername = oFirst.EncryptedUsername
        oSecond.EncryptedPassword = oFirst.EncryptedPassword
        oSecond.EncryptedClientID = oFirst.EncryptedClientID
        oSecond.EncryptedClientSecret = oFirst.EncryptedClientSecret
        oSecond.EncryptedSiteID = oFirst.EncryptedSiteID

        ' The first connection got plain values and the second got only encrypted ones, and both
        ' must report the same plain settings. So setting an encrypted property has to decrypt and
        ' push the value through to the live connection.
        For Each oConnection As iKHShare In {oFirst.FileShareConnection, oSecond.FileShareConnection}
            Assert.Equal("acme", oConnection.Hostname)
            Assert.Equal("user", oConnection.Username)
            Assert.Equal("p&ss", oConnection.Password)
            Assert.Equal("id", oConnection.ClientID)
            Assert.Equal("secret", oConnection.ClientSecret)
            Assert.Equal("site", oConnection.SiteID)
        Next
        ' Domain is checked on the first share alone, because no encrypted domain is copied to the
        ' second.
        Assert.Equal("dom", oFirst.FileShareConnection.Domain)
        ' Both shares are killed so "enc1" and "enc2" don't stay in the shared FileShares table
        ' for later tests.
        oFirst.Kill()
        oSecond.Kill()
    End Sub

    <Fact>
    Public Sub HighQIsExpiredBeforeAnyLogin()
        Dim oShare As FileShare = FileShareHandler.GetDisconnectedFileShare("site.example", "", "expired", "HighQ", 2, "", "", "")
        ' A HighQ connection counts as expired until a login succeeds.
        Assert.True(oShare.FileShareConnection.Expired)
        oShare.Kill()
    End Sub

End Class
