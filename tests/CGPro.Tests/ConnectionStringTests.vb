Imports ConnectionString
Imports Xunit

''' <summary>
''' The tests compare exact connection-string text, so the key order each connection type produces
''' is part of what they check.
''' </summary>
Public Class ConnectionStringTests

    <Fact>
    Public Sub SqlConnectionStringBuildsSupplyAndTrustedStringsAndRoundTripsThroughXML()
        Dim oSupplied As New SQLConnectionString("dbhost,1433", "Shop", ConnectionType.Supplied, "shopuser", "shoppass")
        ' The supplied form is expected to keep the data source as given, port after the comma,
        ' and to carry the user and password.
        Assert.Equal("Provider=SQLOLEDB.1;Data Source=dbhost,1433;Initial Catalog=Shop;User ID=shopuser;Password=shoppass", oSupplied.ConnectionString)
        Dim oTrusted As New SQLConnectionString("dbhost", "Shop", ConnectionType.Trusted, "shopuser", "shoppass")
        ' The trusted form is expected to drop both credentials for Integrated Security=SSPI,
        ' although the constructor was given them.
        Assert.Equal("Provider=SQLOLEDB.1;Integrated Security=SSPI;Initial Catalog=Shop;Data Source=dbhost", oTrusted.ConnectionString)

        Dim sXML As String = oTrusted.ToXML
        ' The trusted string was built with a password, yet its XML must not hold it.
        Assert.DoesNotContain("shoppass", sXML)
        Dim oDoc As New System.Xml.XmlDocument
        oDoc.LoadXml(sXML)
        Dim oRead As New SQLConnectionString(oDoc.DocumentElement)
        Assert.Equal(oTrusted.ConnectionString, oRead.ConnectionString)
        oDoc.LoadXml(oSupplied.ToXML)
        ' The supplied string is expected to come back whole from its XML, password included.
        Assert.Equal(oSupplied.ConnectionString, New SQLConnectionString(oDoc.DocumentElement).ConnectionString)

        oDoc.LoadXml("<connectionString><connectiondatabase>Shop</connectiondatabase></connectionString>")
        ' An element naming only a database is expected to fail with InvalidCastException while it
        ' is read.
        Assert.Throws(Of InvalidCastException)(Function() New SQLConnectionString(oDoc.DocumentElement))
    End Sub

    <Fact>
    Public Sub SqlConnectionStringEqualsComparesServerDatabaseAndPortOnly()
        Dim oConnection As New SQLConnectionString("dbhost,1433", "Shop", ConnectionType.Supplied, "a", "b")
        ' Equality is expected to ignore connection type and credentials, so a trusted string with
        ' no user equals the supplied one.
        Assert.True(oConnection.Equals(New SQLConnectionString("dbhost,1433", "Shop", ConnectionType.Trusted)))
        ' "dbhost" and "dbhost,1433" differ, so a missing port counts as different rather than as
        ' 1433.
        Assert.False(oConnection.Equals(New SQLConnectionString("dbhost", "Shop", ConnectionType.Supplied, "a", "b")))
        Assert.False(oConnection.Equals(New SQLConnectionString("dbhost,1433", "Other", ConnectionType.Supplied, "a", "b")))
        Assert.False(oConnection.Equals(New SQLConnectionString("otherhost,1433", "Shop", ConnectionType.Supplied, "a", "b")))
    End Sub

End Class
