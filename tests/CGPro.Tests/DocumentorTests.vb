Imports System.IO
Imports System.Xml
Imports ServersDLL.DataLayer
Imports Xunit

Public Class DocumentorTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a dash-free GUID, so
    ''' one test's comments files never meet another's; the constructor creates it and Dispose
    ''' deletes it with all its contents.
    ''' </summary>
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "DocumentorTests" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    ''' <summary>
    ''' The sample holds one server with one database, the Shop, and every test reaches that
    ''' database through here.
    ''' </summary>
    Private Shared Function Shop(ByVal oServers As ServerCollection) As Database
        Return oServers(0).DatabaseCollection(0)
    End Function

    ' Gives every documented object of the sample a description of its own.
    Private Shared Function DescribedServers() As ServerCollection
        Dim oServers As ServerCollection = SampleData.Servers()
        Dim oDatabase As Database = Shop(oServers)
        oDatabase.Description = "The shop"
        oDatabase.Tables(0).Description = "People who buy"
        oDatabase.Tables(0).Fields(1).Description = "Full name"
        ' The description carries a comma and an accented letter, and the save and load tests both
        ' expect it back unchanged.
        oDatabase.Views(0).Description = "Orders with their customer, café"
        oDatabase.StoredProcedures(0).Description = "Orders of one customer"
        oDatabase.StoredProcedures(0).Parameters(1).Description = "Earliest order date"
        oDatabase.StoredFunctions(0).Description = "What a customer spent"
        Return oServers
    End Function

    <Fact>
    Public Sub SaveDescriptionsWritesOneCommentsFilePerDatabase()
        ' The file name is built from server and database, here localhost and Shop, and the file
        ' holds one description node per object.
        Call New DBDocumentor.Documentor(DescribedServers()).SaveDescriptions(msFolder)

        Dim oDocument As New XmlDocument
        oDocument.Load(Path.Combine(msFolder, "localhost_Shop_Comments.xml"))
        Dim oFound As New List(Of String)
        ' Each node is flattened to parent/type:name=description so that each object is compared
        ' as one string; the first node must be the database itself, under its server.
        For Each oNode As XmlNode In oDocument.SelectNodes("descriptions/description")
            oFound.Add(oNode("parentObjectName").InnerText & "/" & oNode("objectType").InnerText & ":" & oNode("objectName").InnerText & "=" & oNode("userDescription").InnerText)
        Next
        Assert.Equal("localhost/Database:Shop=The shop", oFound(0))
        Assert.Contains("Shop/Table:Customer=People who buy", oFound)
        Assert.Contains("Customer/Field:Name=Full name", oFound)
        Assert.Contains("Shop/View:CustomerOrders=Orders with their customer, café", oFound)
        Assert.Contains("Shop/Stored_Procedures:GetCustomerOrders=Orders of one customer", oFound)
        Assert.Contains("GetCustomerOrders/Parameter:@FromDate=Earliest order date", oFound)
        Assert.Contains("Shop/Stored_Function:CustomerTotal=What a customer spent", oFound)
        ' A field with no description is still written, with an empty userDescription, so its
        ' entry ends at the equals sign.
        Assert.Contains("Orders/Field:Total=", oFound)
    End Sub

    <Fact>
    Public Sub LoadDescriptionsPutsTheSavedDescriptionsBackOnEachObject()
        Call New DBDocumentor.Documentor(DescribedServers()).SaveDescriptions(msFolder)
        ' A fresh sample without descriptions, so every value asserted below can only have come
        ' from the saved file.
        Dim oServers As ServerCollection = SampleData.Servers()

        ' The servers to fill are passed to LoadDescriptions, so the documentor is built with
        ' Nothing here.
        Call New DBDocumentor.Documentor(Nothing).LoadDescriptions(oServers, msFolder)

        Dim oDatabase As Database = Shop(oServers)
        Assert.Equal("The shop", oDatabase.Description)
        Assert.Equal("People who buy", oDatabase.Tables(0).Description)
        Assert.Equal("Orders with their customer, café", oDatabase.Views(0).Description)
        Assert.Equal("Orders of one customer", oDatabase.StoredProcedures(0).Description)
        Assert.Equal("What a customer spent", oDatabase.StoredFunctions(0).Description)
    End Sub

    <Fact>
    Public Sub LoadDescriptionsFromAFolderWithoutCommentsLeavesEveryDescription()
        Dim oServers As ServerCollection = DescribedServers()

        ' The folder exists but holds no comments file, so the descriptions set by
        ' DescribedServers must stay as they are.
        Call New DBDocumentor.Documentor(oServers).LoadDescriptions(oServers, msFolder)

        Assert.Equal("The shop", Shop(oServers).Description)
        Assert.Equal("People who buy", Shop(oServers).Tables(0).Description)
        Assert.Equal("Orders of one customer", Shop(oServers).StoredProcedures(0).Description)
    End Sub
End Class
