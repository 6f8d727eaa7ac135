Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The stored procedure, data access, data object, facade, web page, web service and Windows form add-ins through
''' the host: the real frmMain.DoAction loads each from Addins\, binds the events that the add-in
''' declares by name, and the add-in refuses a key that is not a key, reports it and finishes
''' without generating.
''' </summary>
Public Class GeneratorHostTests
    Inherits MainWindowTestBase

    <Theory>
    <InlineData("ProcGenerator.dll")>
    <InlineData("DAOGenerator.dll")>
    <InlineData("DataObjectGenerator.dll")>
    <InlineData("FaciaObjectGenerator.dll")>
    <InlineData("WebAppGenerator.dll")>
    <InlineData("WebServiceGenerator.dll")>
    <InlineData("WinFormGenerator.dll")>
    Public Sub DoAction_ReportsTheRefusalOfANonKeyAndFinishes(ByVal sDLL As String)
        SetField("moWorkingServers", SampleData.Servers())
        ' The options of an open project (a copy of the defaults), as the Build menu hands them on.
        SetField("moSavingOptions", GeneratorRun.Options())
        Dim oAddin As Object = Nothing
        Dim sRefusal As String = Nothing
        ' The form shows the reported error in a message box; the add-in is read while it is open.
        OnNextDialog("OK", Sub(f)
                               oAddin = Member("oAddin")
                               sRefusal = CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                           End Sub)

        Run("DoAction", sDLL, 0, "not a key")

        Assert.Contains("Addins", oAddin.GetType.Assembly.Location)
        Assert.Equal("Invlaid registration key supplied", sRefusal)
        ' Finished reached the form, which removed its handlers and let the add-in go.
        Assert.Equal("Finished Processing", CType(Member("lblMessage"), Label).Text)
        Assert.Null(Member("oAddin"))
        Assert.Null(oAddin.GetType.GetField("FinishedEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oAddin))
        Dim oServer As ServersDLL.DataLayer.Server = CType(Member("moWorkingServers"), ServersDLL.DataLayer.ServerCollection)(0)
        Assert.Null(oServer.DatabaseCollection(0).Tables(0).DataAccesObject)
        Assert.Null(oServer.DatabaseCollection(0).Tables(0).UserInterfaceObject)
        Assert.Null(oServer.DatabaseCollection(0).Tables(0).WebServices)
        Assert.Null(oServer.MainFormScript)
        Assert.Null(oServer.DatabaseCollection(0).StoredProcedureScript)
    End Sub

End Class
