Imports System.IO
Imports System.Text

Imports GeneratorOptions

Public Class Template
    ''' <summary>
    ''' Holds the loaded XML template; only its first table is searched, and its rows need name,
    ''' language and script columns.
    ''' </summary>
    Private dataTemplate As System.Data.DataSet = New System.Data.DataSet
    Private sLanguage As String
#Region "Properties"
    Private mOptions As GeneratorOptions.GeneratorOptions
    ''' <summary>
    ''' Leaves the language, options and data set empty; only the other constructor assigns the
    ''' options that BuildString reads.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The language is validated before anything is stored, then the file is loaded, so a blank
    ''' language or missing file throws before ReadXml runs.
    ''' </summary>
    Public Sub New(ByVal Language As String, ByVal FilePath As String, ByVal Options As GeneratorOptions.GeneratorOptions)
        CheckLanguage(Language)
        sLanguage = Language
        mOptions = Options
        LoadTemplate(FilePath)
    End Sub
    Public Property Language() As String
        Get
            Return sLanguage
        End Get
        Set(ByVal Value As String)
            ' The setter skips the blank check that the constructor applies.
            sLanguage = Value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' ReadXml runs only after CheckFileSupplied has confirmed a non-blank path to an existing
    ''' file.
    ''' </summary>
    Public Sub LoadTemplate(ByVal FilePath As String)
        CheckFileSupplied(FilePath)
        dataTemplate.ReadXml(FilePath)
    End Sub
    ''' <summary>
    ''' Compares name and language ignoring case and returns the first matching script with its
    ''' placeholders filled; with no match it returns Nothing.
    ''' </summary>
    Public Function GetItem(ByVal pName As String) As String
        ' Rows are scanned in file order, so where a name and language pair repeats, the first row
        ' wins.
        For Each row As DataRow In dataTemplate.Tables(0).Rows
            If UCase(row("name")) = pName.ToUpper Then
                If UCase(row("language")) = sLanguage.ToUpper Then
                    Return BuildString(row("script"))
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the single-argument overload, name and language must match exactly, including case,
    ''' and the stored language is not used.
    ''' </summary>
    Public Function GetItem(ByVal pName As String, ByVal pLanguage As String) As String
        For Each row As DataRow In dataTemplate.Tables(0).Rows
            If row("name") = pName Then
                If row("language") = pLanguage Then
                    Return BuildString(row("script"))
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Every occurrence of each @@ token in the script is replaced with the matching prefix from
    ''' the options. Tokens not listed here pass through unchanged.
    ''' </summary>
    Private Function BuildString(ByVal s As String) As String
        Dim sOutput As New StringBuilder
        sOutput.Append(s)
        'Code Generation Options
        sOutput.Replace("@@BOOLEANPREFIX", mOptions.CodeGenerationOptions.BooleanPrefix)
        sOutput.Replace("@@BYTEPREFIX", mOptions.CodeGenerationOptions.BytePrefix)
        sOutput.Replace("@@DATEPREFIX", mOptions.CodeGenerationOptions.DatePrefix)
        sOutput.Replace("@@DOUBLEPREFIX", mOptions.CodeGenerationOptions.DoublePrefix)
        sOutput.Replace("@@ENUMPREFIX", mOptions.CodeGenerationOptions.EnumPrefix)
        sOutput.Replace("@@INT16PREFIX", mOptions.CodeGenerationOptions.Int16Prefix)
        sOutput.Replace("@@INTEGERPREFIX", mOptions.CodeGenerationOptions.Int32Prefix)
        sOutput.Replace("@@LONGPREFIX", mOptions.CodeGenerationOptions.Int64Prefix)
        sOutput.Replace("@@MEMBERVARIABLEPREFIX", mOptions.CodeGenerationOptions.MemberVariablePrefix)
        sOutput.Replace("@@OBJECTPREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
        sOutput.Replace("@@SIGLEPREFIX", mOptions.CodeGenerationOptions.SinglePrefix)
        sOutput.Replace("@@STRINGPREFIX", mOptions.CodeGenerationOptions.StringPrefix)
        sOutput.Replace("@@LINKPREFIX", mOptions.CodeGenerationOptions.LinkPrefix)
        'Interface Generation Options
        sOutput.Replace("@@BUTTONPREFIX", mOptions.InterfaceGenerationOptions.ButtonPrefix)
        sOutput.Replace("@@LABELPREFIX", mOptions.InterfaceGenerationOptions.LabelPrefix)
        sOutput.Replace("@@CHECKBOXPREFIX", mOptions.InterfaceGenerationOptions.CheckBoxPrefix)
        sOutput.Replace("@@COMBOBOXPREFIX", mOptions.InterfaceGenerationOptions.ComboBoxPrefix)
        sOutput.Replace("@@DATEPREFIX", mOptions.InterfaceGenerationOptions.DatePickerPrefix)
        sOutput.Replace("@@FORMPREFIX", mOptions.InterfaceGenerationOptions.FormPrefix)
        sOutput.Replace("@@DATAGRIDPREFIX", mOptions.InterfaceGenerationOptions.GridPrefix)
        sOutput.Replace("@@IMAGEPREFIX", mOptions.InterfaceGenerationOptions.ImagePrefix)
        sOutput.Replace("@@MENUPREFIX", mOptions.InterfaceGenerationOptions.MenuPrefix)
        sOutput.Replace("@@TEXTBOXPREFIX", mOptions.InterfaceGenerationOptions.TextBoxPrefix)
        sOutput.Replace("@@PANELPREFIX", mOptions.InterfaceGenerationOptions.PanelPrefix)
        sOutput.Replace("@@VSBPREFIX", mOptions.InterfaceGenerationOptions.VerticalScrollBarPrefix)
        sOutput.Replace("@@HSBPREFIX", mOptions.InterfaceGenerationOptions.HorizontalScrollBarPrefix)

        Return sOutput.ToString
    End Function
    ''' <summary>
    ''' Rejects a null, blank or nonexistent path with ArgumentException before ReadXml is reached.
    ''' </summary>
    Private Sub CheckFileSupplied(ByVal FilePath As String)
        If FilePath Is Nothing Then
            Throw New System.ArgumentException("Template file not supplied")
        End If
        If FilePath.Trim = "" Then
            Throw New System.ArgumentException("Template file not supplied")
        End If
        If Not File.Exists(FilePath) Then
            Throw New System.ArgumentException("Template file supplied doesn't exist")
        End If
    End Sub
    ''' <summary>
    ''' Nothing is tested before Trim so a null language raises ArgumentException rather than a null
    ''' reference error.
    ''' </summary>
    Private Sub CheckLanguage(ByVal pLanguage As String)
        If pLanguage Is Nothing Then
            Throw New System.ArgumentException("Language file not supplied")
        End If
        If pLanguage.Trim = "" Then
            Throw New System.ArgumentException("Language file not supplied")
        End If
    End Sub
End Class
