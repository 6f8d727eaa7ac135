Imports Xunit

''' <summary>
''' Round-trips text through the two encryption classes and checks that a project XML file comes
''' back with its encrypted values decrypted.
''' </summary>
Public Class SecurityTests
    <Fact>
    Public Sub SecurityClassEncryptThenDecryptGivesTheTextBack()
        Dim oSecurity As New Security.SecurityClass
        Dim sEncrypted As String = oSecurity.Encrypt("Password=secret;")
        ' Without this check, an Encrypt that returned its input unchanged would still pass the
        ' round trip.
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
    <Fact>
    Public Sub GetSafeXMLFileDecryptsTwoConnectionsToTheSameDatabase()
        Dim oSecurity As New Security.SecurityClass
        ' The database name is encrypted inside a connection element. The file repeats that
        ' element, so the expected text shows whether the second occurrence is decrypted too.
        Dim sConnection As String = "<connection><connectiondatabase>" & oSecurity.Encrypt("Shop") & "</connectiondatabase></connection>"
        Dim sFile As String = System.IO.Path.GetTempFileName()
        System.IO.File.WriteAllText(sFile, "<project>" & sConnection & sConnection & "</project>")
        Try
            Assert.Equal("<project><connection><connectiondatabase>Shop</connectiondatabase></connection><connection><connectiondatabase>Shop</connectiondatabase></connection></project>", oSecurity.GetSafeXMLFile(sFile))
        Finally
            ' Runs even when the assertion fails, so the temporary file never outlives the test.
            System.IO.File.Delete(sFile)
        End Try
    End Sub
End Class
