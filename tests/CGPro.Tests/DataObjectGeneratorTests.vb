Imports ServersDLL.DataLayer
Imports Xunit

''' <summary>
''' Runs data-object generation over the prepared sample server. For every object from the first
''' database, it checks that the script declares both the Do class and the DoCollection class, each
''' followed by vbCrLf, and that no @@ marker is left.
''' </summary>
Public Class DataObjectGeneratorTests

    <Fact>
    Public Sub EachObjectGetsADataClassAndItsCollection()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        Dim oServers As ServerCollection = GeneratorRun.Prepared(oOptions)
        GeneratorRun.DataObjects(oServers, oOptions)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServers(0).DatabaseCollection(0))
            Dim sScript As String = oObject.DataObject.Script
            Assert.Contains("Public Class " & oObject.GenerateName & "Do" & vbCrLf, sScript)
            Assert.Contains("Public Class " & oObject.GenerateName & "DoCollection" & vbCrLf, sScript)
            Assert.DoesNotContain("@@", sScript)
        Next
    End Sub

End Class
