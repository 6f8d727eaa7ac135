' Abstract base for add-ins: subclasses implement setup, menu, option and window steps, and raise
' events to report errors, messages, progress, forms to show and completion.
Imports GeneratorOptions
Imports System.Windows.Forms

Public MustInherit Class AddIns
	Public Event ReportError(ByVal ex As System.Exception)
	Public Event ReportMessage(ByVal pMessage As String)
	Public Event ReportProgress(ByVal pCurrent As Integer)
	Public Event ShowWindow(ByVal pForm As Form)
	Public Event Finished(ByVal oServer As Object)

	Public MustOverride Sub GetNextWindow()
	Public MustOverride Sub UseWizardFlag()
	Public MustOverride Sub GetUserOptions()
	Public MustOverride Sub HandleMenu(ByVal pOption As Integer)
	Public MustOverride Sub Initialize(ByVal oServer As Object, ByVal oOptions As Object, ByVal Key As String)
End Class
