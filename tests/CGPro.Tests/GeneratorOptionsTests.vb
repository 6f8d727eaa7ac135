Imports System.ComponentModel
Imports System.IO
Imports GeneratorOptions
Imports Xunit

Public Class GeneratorOptionsTests

    <Fact>
    Public Sub OptionsSavedAndReadBackKeepTheirValuesAndCloneEqualsTellsAChange()
        Dim oOptions As New GeneratorOptions.GeneratorOptions
        oOptions.ProjectName = "Shop App"
        oOptions.Regions.ConstructorRegionName = "Builders"
        oOptions.Regions.MethodRegionName = "Méthodes & Co"
        oOptions.Namespaces.DataLayerNameSpace = "ShopData"
        oOptions.SQLGenerationOptions.TablePrefix = "t"
        oOptions.SQLGenerationOptions.GenerateDeleteProcedures = False
        oOptions.CodeGenerationOptions.StringPrefix = "str"
        oOptions.InterfaceGenerationOptions.ButtonColour = System.Drawing.Color.Red
        oOptions.ApplicationVersion.Minor = 7

        ' A GUID in the file name keeps runs apart, and the Finally deletes the file whether the
        ' assertions pass or not.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CGProOptions" & Guid.NewGuid.ToString("N") & ".xml")
        Try
            ' The options are written to XML and read back through the constructor that takes a
            ' path, and Equals must find every value set above unchanged.
            oOptions.SaveXML(sFile)
            Dim oRead As New GeneratorOptions.GeneratorOptions(sFile)
            Assert.True(oRead.Equals(oOptions))
            ' The project name comes back with its space turned into an underscore; the method
            ' region name keeps its accented letter and ampersand.
            Assert.Equal("Shop_App", oRead.ProjectName)
            Assert.Equal("t", oRead.SQLGenerationOptions.TablePrefix)
            Assert.Equal("Méthodes & Co", oRead.Regions.MethodRegionName)
            Assert.Equal(CShort(7), oRead.ApplicationVersion.Minor)
            ' Default options must differ from the read copy, so Equals compares values and does
            ' not hold for any two instances.
            Assert.False(New GeneratorOptions.GeneratorOptions().Equals(oRead))
        Finally
            File.Delete(sFile)
        End Try

        ' Clone gives an independent copy: changing the copy's string prefix makes the two unequal
        ' and leaves the original's prefix as it was.
        Dim oCopy As GeneratorOptions.GeneratorOptions = oOptions.Clone
        Assert.True(oCopy.Equals(oOptions))
        oCopy.CodeGenerationOptions.StringPrefix = "s"
        Assert.False(oCopy.Equals(oOptions))
        Assert.Equal("str", oOptions.CodeGenerationOptions.StringPrefix)
    End Sub

    <Fact>
    Public Sub PropertyGridConvertersBuildTheOptionsFromTheirDottedText()
        ' Each converter takes dot-separated parts in a fixed property order; for the regions that
        ' is a flag, then the region names from constructor to constants.
        Dim oRegions As GenerateRegions = TypeDescriptor.GetConverter(GetType(GenerateRegions)).ConvertFrom("True.Ctor.Dtor.Fields.Methods.Props.Asserts.Overrides.Consts")
        Assert.Equal("Ctor", oRegions.ConstructorRegionName)
        Assert.Equal("Consts", oRegions.ConstantsRegionName)

        Dim oNamespaces As NameSpaces = TypeDescriptor.GetConverter(GetType(NameSpaces)).ConvertFrom("True.Dal.Data.Facia.Types")
        Assert.Equal("Facia", oNamespaces.FaciaLayerNameSpace)

        ' In this text the eleventh part is the string prefix and the fifteenth the link prefix.
        Dim oCode As CodeGenerateOptions = TypeDescriptor.GetConverter(GetType(CodeGenerateOptions)).ConvertFrom("b.byt.dt.d.i16.i32.i64.m.o.sin.str.True.False.False.lnk.True")
        Assert.Equal("str", oCode.StringPrefix)
        Assert.Equal("lnk", oCode.LinkPrefix)

        ' Type prefixes (12 to 33) may be empty, as their defaults are.
        Dim sSql As String = "Del.Ins.Upd.Sel.tbl.sp.True.True.True.False.False.False." & New String("."c, 22) & "True.fn.vw.True"
        ' The first part is the delete procedure prefix, and parts seven to twelve are flags. The
        ' 22 dots after them leave 22 empty parts, counted from zero as 12 to 33, so the final
        ' four parts follow, the third being the view prefix.
        Dim oSql As SQLGenerateOptions = TypeDescriptor.GetConverter(GetType(SQLGenerateOptions)).ConvertFrom(sSql)
        Assert.Equal("Del", oSql.DeleteProcedurePrefix)
        Assert.False(oSql.GenerateDeleteProcedures)
        Assert.Equal("vw", oSql.ViewPrefix)

        ' A prefix that starts with a digit or holds a space is refused.
        Assert.Throws(Of ArgumentException)(Function() TypeDescriptor.GetConverter(GetType(SQLGenerateOptions)).ConvertFrom(sSql.Replace("tbl", "1tbl")))
        ' The refusal also holds for the code options, where the string prefix place has a space,
        ' and for the namespaces, where a name has a space.
        Assert.Throws(Of ArgumentException)(Function() TypeDescriptor.GetConverter(GetType(CodeGenerateOptions)).ConvertFrom("b.byt.dt.d.i16.i32.i64.m.o.sin.s r.True.False.False.lnk.True"))
        Assert.Throws(Of ArgumentException)(Function() TypeDescriptor.GetConverter(GetType(NameSpaces)).ConvertFrom("True.Dal.Da ta.Facia.Types"))
    End Sub

End Class
