Imports System.IO
Imports ServersDLL
Imports ServersDLL.DataLayer
Imports Xunit

Public Class DataLayerTests

    ''' <summary>
    ''' Writes the model as text, nesting server, database, table and field, so that two models
    ''' compare with one string equality; scripts count by length only, and each field's properties
    ''' join with "|".
    ''' </summary>
    Private Shared Function Describe(ByVal oServers As ServerCollection) As String
        Dim s As New System.Text.StringBuilder
        For Each oServer As Server In oServers
            s.AppendLine("server " & oServer.Name)
            For Each oDB As Database In oServer.DatabaseCollection
                ' The full connection string is included, so a loaded model must also give back
                ' its password.
                s.AppendLine("database " & oDB.Name & " " & oDB.Type & " " & oDB.ConnectionString.ConnectionString)
                For Each oTable As Table In oDB.Tables
                    s.AppendLine("table " & oTable.Name & " " & oTable.SQLName & " " & oTable.Owner & " " & oTable.Script.Length)
                    For Each oField As Field In oTable.Fields
                        s.AppendLine(String.Join("|", oField.Name, oField.Type, oField.Length, oField.Precision, oField.IsNullable, oField.IsPrimaryKey, oField.IsIdentity, oField.IsKey, oField.MinLength, oField.MaxLength, oField.DefaultNullValue, oField.Table))
                    Next
                Next
                For Each oView As View In oDB.Views
                    s.AppendLine("view " & oView.Name & " " & oView.Script.Length & " " & oView.Fields.Count)
                Next
                For Each oProc As StoredProc In oDB.StoredProcedures
                    s.AppendLine("proc " & oProc.Name & " " & oProc.Script.Length)
                    For Each oParameter As Parameters In oProc.Parameters
                        s.AppendLine(oParameter.Name & "|" & oParameter.Type)
                    Next
                Next
                For Each oFunction As StoredFunction In oDB.StoredFunctions
                    s.AppendLine("function " & oFunction.Name & " " & oFunction.Script.Length & " " & oFunction.Parameters.Count & " " & oFunction.ReturnParameters.Count)
                Next
                For Each oRelationship As Relationship In oDB.Relationships
                    s.AppendLine(String.Join("|", oRelationship.JoinType, oRelationship.LeftTable, oRelationship.LeftField, oRelationship.RightTable, oRelationship.RightField))
                Next
            Next
        Next
        Return s.ToString
    End Function

    <Fact>
    Public Sub ProjectFileSavedAndLoadedBackKeepsTheModelWithAnEncryptedConnectionString()
        Dim oServers As ServerCollection = SampleData.Servers()
        ' A GUID in the name keeps runs from sharing a file.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CGProProject" & Guid.NewGuid.ToString("N") & ".xml")
        Try
            oServers.SaveLoadedServers(sFile)
            Dim sXML As String = File.ReadAllText(sFile)
            Assert.DoesNotContain("shoppass", sXML)
            ' Once the "<name>Shop<" element is removed, "Shop<" must not appear, so the
            ' connection string's catalog is not stored as plain text.
            Assert.DoesNotContain("Shop<", sXML.Replace("<name>Shop<", ""))

            Dim oLoaded As New ServerCollection(LoadServerType.XML, sFile, SampleData.TokenFile)
            Assert.Equal(Describe(oServers), Describe(oLoaded))
            ' The password must be readable again after loading, though absent from the file.
            Assert.Contains("Password=shoppass", oLoaded(0).DatabaseCollection(0).ConnectionString.ConnectionString)
        Finally
            ' The temporary file is removed even when an assertion fails.
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub ProjectFileThatIsNoProjectGivesTheLoadErrorAndAnUnreadableFileLoadsNothing()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CGProProject" & Guid.NewGuid.ToString("N") & ".xml")
        Try
            File.WriteAllText(sFile, "<servers><server><name>x</name><databases><database><name>Shop</name><type>MSSQL</type><connectionString>plain</connectionString></database></databases></server></servers>")
            ' A connection string stored as plain text is expected to fail with this exact
            ' message.
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() New ServerCollection(LoadServerType.XML, sFile, SampleData.TokenFile))
            Assert.Equal("Could not load the requested XML", ex.Message)

            File.WriteAllText(sFile, "not xml at all")
            ' Text that is not XML at all is expected to give an empty collection instead of an
            ' exception.
            Assert.Equal(0, New ServerCollection(LoadServerType.XML, sFile, SampleData.TokenFile).Count)
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub ModelWithDatetimeColumnsClonesWithItsQuotedDateDefaultAndBounds()
        Dim oServers As ServerCollection = SampleData.Servers()
        Dim oCreated As Field = oServers(0).DatabaseCollection(0).Tables.FindByName("Customer").Fields.FindByName("Created")
        ' A datetime column's null default is expected in quotes, date and time included.
        Assert.Equal("""01/01/0001 00:00:00""", oCreated.DefaultNullValue)
        oCreated.MinLength = "2000-01-31"
        ' A minimum set without quotes is expected to be stored quoted.
        Assert.StartsWith("""", oCreated.MinLength)

        Dim oCopy As Field = oServers.Clone()(0).DatabaseCollection(0).Tables.FindByName("Customer").Fields.FindByName("Created")
        Assert.Equal(oCreated.DefaultNullValue, oCopy.DefaultNullValue)
        Assert.Equal(oCreated.MinLength, oCopy.MinLength)
        ' Clone must copy the field, not share it, while keeping its values.
        Assert.NotSame(oCreated, oCopy)
        ' The copy still checks dates, so text that is no date throws InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Sub() oCopy.DefaultNullValue = "no date")
    End Sub

End Class
