Imports Xunit

Public Class SecurityTests
    <Fact>
    Public Sub SecurityClassEncryptThenDecryptGivesTheTextBack()
        Dim oSecurity As New Security.SecurityClass
        Dim sEncrypted As String = oSecurity.Encrypt("Password=secret;")
        Assert.NotEqual("Password=secret;", sEncrypted)
        Assert.Equal("Password=secret;", oSecurity.Decrypt(sEncrypted))
    End Sub

    <Fact>
    Public Sub ActivationSecurityEncryptThenDecryptGivesTheTextBack()
        Dim oSecurity As New ActivationSecurity.ActivationSecurityClass
        Dim sEncrypted As String = oSecurity.Encrypt("licence text")
        Assert.NotEqual("licence text", sEncrypted)
        Assert.Equal("licence text", oSecurity.Decrypt(sEncrypted))
    End Sub
End Class
