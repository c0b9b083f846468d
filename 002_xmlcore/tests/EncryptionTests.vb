Imports Xunit
Imports xml.core

Public Class EncryptionTests

    <Fact>
    Public Sub EncryptDecrypt()
        ' The non-ASCII text checks that multi-byte characters survive the round trip unchanged.
        Dim secret = EncryptionHelper.Encrypt("Grüße, site", "key-1")
        Assert.NotEqual("Grüße, site", secret)
        Assert.Equal("Grüße, site", EncryptionHelper.Decrypt(secret, "key-1"))
    End Sub

    <Fact>
    Public Sub EncryptedObjectString()
        Dim map As New Maps.MapSettings With {.StartUrl = "http://site.test/", .MapName = "Site", .MaxThreads = 4}
        Dim s = EncryptionHelper.getEncryptObjectString(map, "key-1")
        Dim back As Maps.MapSettings = Nothing
        Assert.True(EncryptionHelper.getDecryptObjectString(s, "key-1", back))
        Assert.Equal({"http://site.test/", "Site", "4"}, {back.StartUrl, back.MapName, CStr(back.MaxThreads)})
        Dim wrong As Maps.MapSettings = Nothing
        Assert.False(EncryptionHelper.getDecryptObjectString(s, "key-2", wrong))
        Assert.False(EncryptionHelper.getDecryptObjectString("not base64!", "key-1", wrong))
        Assert.Null(wrong)
    End Sub

    <Fact>
    Public Sub HashIgnoresCaseOfValueOnly()
        Dim hash = EncryptionHelper.CreateHash("User@Site.test", "salt")
        ' The hash is expected to be 32 upper-case hex characters.
        Assert.Matches("^[0-9A-F]{32}$", hash)
        ' The value is compared without regard to case, while the salt is case-sensitive: "SALT"
        ' fails.
        Assert.True(EncryptionHelper.isHashValid("user@site.test", "salt", hash))
        Assert.False(EncryptionHelper.isHashValid("user@site.test", "SALT", hash))
        Assert.False(EncryptionHelper.isHashValid("other@site.test", "salt", hash))
    End Sub

End Class
