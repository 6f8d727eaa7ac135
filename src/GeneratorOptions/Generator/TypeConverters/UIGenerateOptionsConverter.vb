' Supplies the property-grid conversions for the generator's settings. UIGenerateOptionsConverter
' builds a UIGenerateOptions object from one period-separated string. Each of twenty positions
' becomes a prefix, colour, filename or flag, and each control prefix is checked by
' _validatePrefix before it is stored. LanguageList and VersionList offer closed drop-down lists:
' languages read from Language.xml in the startup folder, and two fixed version names.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Generator.TypeConverters
    Friend Class UIGenerateOptionsConverter
        Inherits ExpandableObjectConverter

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(GeneratorOptions.UIGenerateOptions) Then
                Return True
            End If

            Return MyBase.CanConvertTo(context, destinationType)
        End Function
        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function
        ''' <summary>
        ''' Parsing is purely positional: index 0 is the menu prefix and index 19 the panel prefix,
        ''' so the order of the If blocks below defines the string format.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    ' No field may contain a period, because it would be split in two; a logo
                    ' filename such as logo.png fills positions 6 and 7 and shifts every later
                    ' field by one.
                    Dim d() As String = Split(CType(value, String), ".")


                    If Not IsNothing(d) Then
                        Dim options As New GeneratorOptions.UIGenerateOptions
                        ' A string with fewer than twenty parts makes an index such as d(19) fall
                        ' outside the array, which ends up as the ArgumentException in the Catch
                        ' below; parts after index 19 are ignored.
                        If Not IsNothing(d(0)) Then
                            _validatePrefix(d(0), "Menu")
                            options.MenuPrefix = d(0)
                        End If
                        If Not IsNothing(d(1)) Then
                            _validatePrefix(d(1), "TextBox")
                            options.TextBoxPrefix = d(1)
                        End If
                        If Not IsNothing(d(2)) Then
                            _validatePrefix(d(2), "Grid")
                            options.GridPrefix = d(2)
                        End If
                        If Not IsNothing(d(3)) Then
                            _validatePrefix(d(3), "Image")
                            options.ImagePrefix = d(3)
                        End If
                        If Not IsNothing(d(4)) Then
                            _validatePrefix(d(4), "Button")
                            options.ButtonPrefix = d(4)
                        End If
                        If Not IsNothing(d(5)) Then
                            _validatePrefix(d(5), "Form")
                            options.FormPrefix = d(5)
                        End If
                        If Not IsNothing(d(6)) Then
                            options.LogoFilename = d(6)
                        End If
                        If Not IsNothing(d(7)) Then
                            ' Color.FromName does not throw for an unrecognised name, so colour
                            ' fields never reject input; only prefixes and the Boolean field can
                            ' fail.
                            options.LogoTransparencyColour = System.Drawing.Color.FromName(d(7))
                        End If
                        If Not IsNothing(d(8)) Then
                            options.AlternatingGridItemColour = System.Drawing.Color.FromName(d(8))
                        End If
                        If Not IsNothing(d(9)) Then
                            options.GridCaptionColour = System.Drawing.Color.FromName(d(9))
                        End If
                        If Not IsNothing(d(10)) Then
                            _validatePrefix(d(10), "Date Picker")
                            options.DatePickerPrefix = d(10)
                        End If
                        If Not IsNothing(d(11)) Then
                            _validatePrefix(d(11), "Label")
                            options.LabelPrefix = d(11)
                        End If
                        If Not IsNothing(d(12)) Then
                            ' The VB Boolean conversion accepts text such as True, False or a
                            ' number; any other text throws and is caught below.
                            options.ShowGUIDsinInterface = CType(d(12), Boolean)
                        End If
                        If Not IsNothing(d(13)) Then
                            _validatePrefix(d(13), "Combo Box")
                            options.ComboBoxPrefix = d(13)
                        End If
                        If Not IsNothing(d(14)) Then
                            _validatePrefix(d(14), "Check Box")
                            options.CheckBoxPrefix = d(14)
                        End If
                        If Not IsNothing(d(15)) Then
                            options.BackgroundColour = System.Drawing.Color.FromName(d(15))
                        End If
                        If Not IsNothing(d(16)) Then
                            options.ButtonColour = System.Drawing.Color.FromName(d(16))
                        End If
                        If Not IsNothing(d(17)) Then
                            _validatePrefix(d(17), "HorizontalScrollBar")
                            options.HorizontalScrollBarPrefix = d(17)
                        End If
                        If Not IsNothing(d(18)) Then
                            _validatePrefix(d(18), "VerticalScrollBar")
                            options.VerticalScrollBarPrefix = d(18)
                        End If
                        If Not IsNothing(d(19)) Then
                            _validatePrefix(d(19), "Panel")
                            options.PanelPrefix = d(19)
                        End If
                        Return options
                    End If
                Catch e As Exception
                    ' Every failure, including the specific message raised by _validatePrefix, is
                    ' replaced here by this single message that quotes the whole input string.
                    Throw New ArgumentException("Can not convert '" & CType(value, String) & "' to type UIGenerateOptions Options")
                End Try
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' The string form of a UIGenerateOptions value is always empty, so the grid shows no
            ' summary text for the expandable property.
            If destinationType Is GetType(String) AndAlso TypeOf value Is GeneratorOptions.UIGenerateOptions Then
                Return ""
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        'Ensures that the prefixes used in the UIGenerate options are valid
        Private Sub _validatePrefix(ByVal sPrefix As String, ByVal controlName As String)
            ' A prefix must not start with a digit and may contain only ASCII letters, digits and
            ' underscores; for example, txt_1 passes, 1txt fails the first check and txt-box fails
            ' the loop on the hyphen.
            Dim badstart As Integer = 0
            ' For an empty prefix, Mid returns an empty string and Asc throws, so an empty field
            ' is rejected as well.
            If (Asc(Mid(sPrefix, 1, 1))) > 47 AndAlso (Asc(Mid(sPrefix, 1, 1))) < 58 Then
                badstart = 1
            End If
            If badstart = 1 Then
                Throw New ArgumentException("The variable prefix for " & controlName & " contains invalid characters as it starts with a number")
            End If

            Dim c As Char
            Dim oCharacters As System.CharEnumerator = sPrefix.GetEnumerator()
            While oCharacters.MoveNext()
                c = oCharacters.Current

                ' The codes 97 to 122, 65 to 90, 95 and 48 to 57 are a-z, A-Z, underscore and 0-9;
                ' AndAlso binds tighter than OrElse, so each range is tested as a pair. Spaces,
                ' punctuation and non-ASCII letters fall outside every range.
                If Asc(c) > 96 AndAlso Asc(c) < 123 OrElse Asc(c) > 64 AndAlso Asc(c) < 91 OrElse Asc(c) = 95 OrElse (Asc(c) > 47 AndAlso Asc(c) < 58) Then
                    'do nothing
                Else
                    Throw New ArgumentException("The variable prefix for " & controlName & " contains invalid characters")
                End If
            End While
        End Sub
    End Class
End Namespace

Namespace GeneratorOptions

    Public Class LanguageList
        Inherits StringConverter

        Private langs() As String
        ''' <summary>
        ''' The DataSet persists across calls, so each call to PopulateLanguageDictionary reads the
        ''' file into the same DataSet again.
        ''' </summary>
        Private ds As New DataSet

        Public Sub New()
            Me.PopulateLanguageDictionary()
        End Sub

        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            If langs.Length = 0 Then
                Me.PopulateLanguageDictionary()
            End If
            Return New StandardValuesCollection(langs)
        End Function
        ''' <summary>
        ''' Returning True limits the grid to the listed values instead of also accepting free text.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Sub PopulateLanguageDictionary()
            Dim ht As New Hashtable
            ' langs starts as one empty slot and is reset on every population, so earlier entries
            ' are discarded.
            ReDim langs(0)
            ' A missing or unreadable Language.xml makes ReadXml throw, and the exception
            ' propagates out of the constructor.
            ds.ReadXml(Application.StartupPath & "\Language.xml")
            ' If the file yields no tables, langs remains a one-element array holding Nothing.
            If ds.Tables.Count = 0 Then
                Exit Sub
            End If

            Dim dr As DataRow
            For Each dr In ds.Tables(0).Rows
                ' The Hashtable removes duplicate names while keeping the order of first
                ' appearance; rows English, French, English give langs = {English, French}.
                If Not (ht.Contains(dr("language"))) Then
                    ht.Add(dr("language"), dr("language"))
                    ' The first name fills the initial empty slot, and each later name grows the
                    ' array by one. This keeps the array exactly as long as the number of distinct
                    ' names.
                    If Not langs(UBound(langs)) Is Nothing Then
                        ReDim Preserve langs(UBound(langs) + 1)
                    End If
                    langs(UBound(langs)) = CStr(dr("language"))
                End If
            Next
        End Sub
    End Class

    Public Class VersionList
        Inherits StringConverter

        Private vers() As String

        Public Sub New()
            Me.PopulateVersionDictionary()
        End Sub

        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            If vers.Length = 0 Then
                Me.PopulateVersionDictionary()
            End If
            Return New StandardValuesCollection(vers)
        End Function
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Private Sub PopulateVersionDictionary()
            ' The version list is fixed in code and holds exactly two entries; no file is read.
            ReDim vers(1)
            vers(0) = ".Net 2002"
            vers(1) = ".Net 2003"
        End Sub

    End Class
End Namespace
