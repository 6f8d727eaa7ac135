Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The web page, web service and Windows form add-ins through the host: frmMain.DoAction loads each
''' from Addins\, binds the events it declares by name, and the add-in refuses a key that is not a
''' key, reports it and finishes without generating.
''' </summary>
Public Class FrontEndHostTests
    Inherits MainWindowTestBase

    <Theory>
    <InlineData("WebAppGenerator.dll")>
    <InlineData("WebServiceGenerator.dll")>
    <InlineData("WinFormGenerator.dll")>
    Public Sub DoAction_ReportsTheRefusalOfANonKeyAndFinishes(ByVal sDLL As String)
        SetField("moWorkingServers", SampleData.Servers())
        SetField("moSavingOptions", GeneratorRun.Options())
        Dim oAddin As Object = Nothing
        Dim sRefusal As String = Nothing
        OnNextDialog("OK", Sub(f)
                               oAddin = Member("oAddin")
                               sRefusal = CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                           End Sub)

        Run("DoAction", sDLL, 0, "not a key")

        Assert.Contains("Addins", oAddin.GetType.Assembly.Location)
        Assert.Equal("Invlaid registration key supplied", sRefusal)
        Assert.Equal("Finished Processing", CType(Member("lblMessage"), Label).Text)
        Assert.Null(Member("oAddin"))
        Dim oServer As ServersDLL.DataLayer.Server = CType(Member("moWorkingServers"), ServersDLL.DataLayer.ServerCollection)(0)
        Assert.Null(oServer.DatabaseCollection(0).Tables(0).UserInterfaceObject)
        Assert.Null(oServer.DatabaseCollection(0).Tables(0).WebServices)
        Assert.Null(oServer.MainFormScript)
    End Sub

End Class
