Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The add-in host path: the real frmMain.DoAction loads ProcGenerator.dll from Addins\, binds its
''' events by name, and the add-in refuses a key that is not a key.
''' </summary>
Public Class ProcGeneratorHostTests
    Inherits MainWindowTestBase

    Private Shared Function Handler(ByVal oAddin As Object, ByVal sEvent As String) As [Delegate]
        Return CType(oAddin.GetType.GetField(sEvent & "Event", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oAddin), [Delegate])
    End Function

    <Fact>
    Public Sub DoAction_RunsTheAddinThatRefusesANonKeyAndFinishes()
        ' As HandleMenu leaves them: the selected servers and a copy of the project's options.
        SetField("moWorkingServers", SampleData.Servers())
        SetField("moSavingOptions", New GeneratorOptions.GeneratorOptions With {.Language = "VB.NET"})
        Dim oAddin As Object = Nothing
        Dim sRefusal As String = Nothing
        Dim bBound As Boolean
        ' The add-in shows its refusal in a message box; the add-in and its handlers are read while it is open.
        OnNextDialog("OK", Sub(f)
                               oAddin = Member("oAddin")
                               sRefusal = CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                               bBound = Handler(oAddin, "Finished") IsNot Nothing AndAlso Handler(oAddin, "ReportMessage") IsNot Nothing
                           End Sub)

        Run("DoAction", "ProcGenerator.dll", 0, "not a key")

        Assert.Equal("ProcGenerator.Addin", oAddin.GetType.FullName)
        Assert.Contains("Addins", oAddin.GetType.Assembly.Location)
        Assert.True(bBound)
        Assert.Equal("Invlaid registration key supplied", sRefusal)
        ' Finished reached the form, which removed the handlers and let the add-in go.
        Assert.Equal("Finished Processing", CType(Member("lblMessage"), Label).Text)
        Assert.Null(Member("oAddin"))
        Assert.Null(Handler(oAddin, "Finished"))
        Assert.Null(Handler(oAddin, "ReportMessage"))
        Assert.Null(CType(Member("moWorkingServers"), ServersDLL.DataLayer.ServerCollection)(0).DatabaseCollection(0).StoredProcedureScript)
    End Sub

End Class
