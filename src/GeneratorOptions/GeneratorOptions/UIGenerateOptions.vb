' Stores naming prefixes, colours, a logo path and a GUID display flag, and exposes each one as a
' property described for editing in a PropertyGrid. Every prefix setter passes the new value to
' CheckPrefix before storing it. As a result, each prefix field holds Nothing, an empty string, or
' a string of ASCII letters, digits and underscores that does not start with a digit. GetXML
' writes each setting as a tab-indented option element, Clone copies them through the setters into
' a new instance, and Equals compares them one by one. All three cover the same twenty fields, so
' a new setting has to be added to each of them.
Imports System.ComponentModel
Imports System.Drawing

Namespace GeneratorOptions
''' <summary>
''' The TypeConverter attribute tells component-model tools such as a PropertyGrid which converter
''' to use when showing or editing an instance.
''' </summary>
<TypeConverter(GetType(Generator.TypeConverters.UIGenerateOptionsConverter))> Public Class UIGenerateOptions

    ''' <summary>
    ''' These initial prefixes all pass CheckPrefix, so the rule that every stored prefix is valid
    ''' already holds before any setter runs.
    ''' </summary>
    Private _MenuPrefix As String = "mnu"
    Private _TextBoxPrefix As String = "txt"
    Private _GridPrefix As String = "grd"
    Private _ImagePrefix As String = "img"
    Private _ButtonPrefix As String = "btn"
    Private _FormPrefix As String = "frm"
    ''' <summary>
    ''' There is no initialiser, so LogoFilename starts as Nothing; GetXML still writes an empty
    ''' value for it because the &amp; operator treats Nothing as an empty string.
    ''' </summary>
    Private _LogoFilename As String
    ''' <summary>
    ''' The colour defaults mix a named colour with SystemColors entries, whose actual shade follows
    ''' the colour scheme of the machine the code runs on.
    ''' </summary>
    Private _LogoTransparencyColour As Color = Color.White
    Private _AlternatingGridItemColour As Color = SystemColors.ActiveCaptionText
    Private _GridCaptionColour As Color = SystemColors.ActiveCaption
    Private _DatePickerPrefix As String = "dp"
    Private _LabelPrefix As String = "lbl"
    ''' <summary>
    ''' This flag is exposed as ShowGUIDsinInterface, and GetXML writes it under the id show guids.
    ''' </summary>
    Private _ShowGUIDs As Boolean = False
    Private _ComboBoxPrefix As String = "cbo"
    Private _CheckBoxPrefix As String = "chk"
    Private _BackgroundColour As Color = SystemColors.Window
    Private _ButtonColour As Color = SystemColors.Control
    Private _HorizontalScrollBarPrefix As String = "hsb"
    Private _VerticalScrollBarPrefix As String = "vsb"
    Private _PanelPrefix As String = "pnl"

    ''' <summary>
    ''' Category and Description group and label the property in a PropertyGrid; Browsable(True)
    ''' shows it there and ReadOnly(False) lets the user edit it.
    ''' </summary>
    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property MenuPrefix() As String
        Get
            Return _MenuPrefix
        End Get
        Set(ByVal Value As String)
            ' Validation runs before the assignment, so an invalid value raises ArgumentException
            ' and leaves the previous prefix in place; every prefix setter below follows the same
            ' order.
            CheckPrefix(Value, "Menu")
            _MenuPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property TextBoxPrefix() As String
        Get
            Return _TextBoxPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "TextBox")
            _TextBoxPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property GridPrefix() As String
        Get
            Return _GridPrefix
        End Get
        Set(ByVal Value As String)
            ' The second argument only feeds the exception text, so it should name this property
            ' for the message to point the user at the right field.
            CheckPrefix(Value, "Grid")
            _GridPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property ImagePrefix() As String
        Get
            Return _ImagePrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "Image")
            _ImagePrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property ButtonPrefix() As String
        Get
            Return _ButtonPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "Button")
            _ButtonPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property FormPrefix() As String
        Get
            Return _FormPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "Form")
            _FormPrefix = Value
        End Set
    End Property

    ''' <summary>
    ''' The Editor attribute makes the PropertyGrid offer a file-open dialog for this value; the
    ''' setter stores whatever path it receives without checking that the file exists.
    ''' </summary>
    <Category("Interface Generation Options"), Description("This tells the generator where your logo file is so that it may be copied to your output location"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True), _
    Editor(GetType(System.Windows.Forms.Design.FileNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property LogoFilename() As String
        Get
            Return _LogoFilename
        End Get
        Set(ByVal Value As String)
            _LogoFilename = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This tells the generator what colour to make transparent when using your logo"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property LogoTransparencyColour() As Color
        Get
            Return _LogoTransparencyColour
        End Get
        Set(ByVal Value As Color)
            ' The colour setters accept any Color, including Color.Empty, with no validation.
            _LogoTransparencyColour = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This tells the generator what colour to use for alerating grid items used on the locate screens"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property AlternatingGridItemColour() As Color
        Get
            Return _AlternatingGridItemColour
        End Get
        Set(ByVal Value As Color)
            _AlternatingGridItemColour = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This tells the generator what colour to use for the grid caption when generating locate screens"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property GridCaptionColour() As Color
        Get
            ' This property is stored in _GridCaptionColour. GetXML, Clone and Equals all
            ' use that field for it.
            Return _GridCaptionColour
        End Get
        Set(ByVal Value As Color)
            _GridCaptionColour = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property DatePickerPrefix() As String
        Get
            Return _DatePickerPrefix
        End Get
        Set(ByVal Value As String)
            ' An empty string passes CheckPrefix and is stored, which leaves this control type
            ' with no prefix.
            CheckPrefix(Value, "DatePicker")
            _DatePickerPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property LabelPrefix() As String
        Get
            Return _LabelPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "Label")
            _LabelPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This tells the generator whether it should generate controls for unique identifier (GUID) fields"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property ShowGUIDsinInterface() As Boolean
        Get
            Return _ShowGUIDs
        End Get
        Set(ByVal Value As Boolean)
            _ShowGUIDs = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property ComboBoxPrefix() As String
        Get
            Return _ComboBoxPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "ComboBox")
            _ComboBoxPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property CheckBoxPrefix() As String
        Get
            Return _CheckBoxPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "CheckBox")
            _CheckBoxPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This tells the generator which colour to use for a page's background when generating web forms"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property BackgroundColour() As Color
        Get
            Return _BackgroundColour
        End Get
        Set(ByVal Value As Color)
            _BackgroundColour = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This tells the generator which colour to use for a page's buttons when generating web forms"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property ButtonColour() As Color
        Get
            Return _ButtonColour
        End Get
        Set(ByVal Value As Color)
            _ButtonColour = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property HorizontalScrollBarPrefix() As String
        Get
            Return _HorizontalScrollBarPrefix
        End Get
        Set(ByVal Value As String)
            ' For example, assigning 9x here throws with the message "The variable prefix for
            ' HorizontalScrollBar contains invalid characters as it starts with a number".
            CheckPrefix(Value, "HorizontalScrollBar")
            _HorizontalScrollBarPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property VerticalScrollBarPrefix() As String
        Get
            Return _VerticalScrollBarPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "VerticalScrollBar")
            _VerticalScrollBarPrefix = Value
        End Set
    End Property

    <Category("Interface Generation Options"), _
    Description("This character combination will be placed before any object generated of this type"), _
    DefaultValue(""), _
    DesignOnly(False), _
    [ReadOnly](False), _
    Bindable(False), _
    Browsable(True)> _
    Public Property PanelPrefix() As String
        Get
            Return _PanelPrefix
        End Get
        Set(ByVal Value As String)
            CheckPrefix(Value, "Panel")
            _PanelPrefix = Value
        End Set
    End Property

    ''' <summary>
    ''' Emits one tab-indented option line for each of the twenty settings in a fixed order, with no
    ''' surrounding root element; the id texts act as the keys in the written format.
    ''' </summary>
    Public Function GetXML() As String
        Dim X As String
        Dim oColourConverter As System.Drawing.ColorConverter
        ' ConvertToString writes named and system colours by name, so the default logo
        ' transparency colour is written as White.
        oColourConverter = New System.Drawing.ColorConverter
        ' Prefix values need no XML escaping because CheckPrefix limits them to letters, digits
        ' and underscores; LogoFilename is written exactly as stored.
        X = vbTab & "<option><id>menu prefix</id><value>" & _MenuPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>text box prefix</id><value>" & _TextBoxPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>grid prefix</id><value>" & _GridPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>image prefix</id><value>" & _ImagePrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>button prefix</id><value>" & _ButtonPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>form prefix</id><value>" & _FormPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>logo filename</id><value>" & _LogoFilename & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>logo transparency colour</id><value>" & oColourConverter.ConvertToString(_LogoTransparencyColour) & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>alternating grid item colour</id><value>" & oColourConverter.ConvertToString(_AlternatingGridItemColour) & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>grid caption colour</id><value>" & oColourConverter.ConvertToString(_GridCaptionColour) & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>date picker prefix</id><value>" & _DatePickerPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>label prefix</id><value>" & _LabelPrefix & "</value></option>" & vbNewLine
        ' Boolean.ToString writes True or False.
        X = X & vbTab & "<option><id>show guids</id><value>" & _ShowGUIDs.ToString & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>combo box prefix</id><value>" & _ComboBoxPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>check box prefix</id><value>" & _CheckBoxPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>background colour</id><value>" & oColourConverter.ConvertToString(_BackgroundColour) & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>button colour</id><value>" & oColourConverter.ConvertToString(_ButtonColour) & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>horizontal scroll bar prefix</id><value>" & _HorizontalScrollBarPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>vertical scroll bar prefix</id><value>" & _VerticalScrollBarPrefix & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>panel prefix</id><value>" & _PanelPrefix & "</value></option>" & vbNewLine
        Return X
    End Function

    ''' <summary>
    ''' Copies all twenty settings into a new instance through its property setters, so each prefix
    ''' goes through CheckPrefix again. This cannot throw, because each source prefix either passed
    ''' that check already or is one of the valid defaults. Colours are value types and strings are
    ''' immutable, so the copy shares no mutable state with the original.
    ''' </summary>
    Public Function Clone() As UIGenerateOptions

        Clone = New UIGenerateOptions
        Clone.AlternatingGridItemColour = _AlternatingGridItemColour
        Clone.BackgroundColour = _BackgroundColour
        Clone.ButtonColour = _ButtonColour
        Clone.ButtonPrefix = _ButtonPrefix
        Clone.CheckBoxPrefix = _CheckBoxPrefix
        Clone.ComboBoxPrefix = _ComboBoxPrefix
        Clone.DatePickerPrefix = _DatePickerPrefix
        Clone.FormPrefix = _FormPrefix
        Clone.GridCaptionColour = _GridCaptionColour
        Clone.GridPrefix = _GridPrefix
        Clone.ImagePrefix = _ImagePrefix
        Clone.LabelPrefix = _LabelPrefix
        Clone.LogoFilename = _LogoFilename
        Clone.LogoTransparencyColour = _LogoTransparencyColour
        Clone.MenuPrefix = _MenuPrefix
        Clone.ShowGUIDsinInterface = _ShowGUIDs
        Clone.TextBoxPrefix = _TextBoxPrefix
        Clone.HorizontalScrollBarPrefix = _HorizontalScrollBarPrefix
        Clone.VerticalScrollBarPrefix = _VerticalScrollBarPrefix
        Clone.PanelPrefix = _PanelPrefix

    End Function

    ''' <summary>
    ''' Overload that compares all twenty settings and returns False at the first difference, or
    ''' True only when every one matches; Value must not be Nothing because its properties are read
    ''' directly.
    ''' </summary>
    Public Function Equals(ByVal Value As UIGenerateOptions) As Boolean

        ' Color.Equals compares a colour's name and kind as well as its ARGB value, so Color.White
        ' does not equal Color.FromArgb(255, 255, 255) even though they look the same.
        If Value.AlternatingGridItemColour.Equals(_AlternatingGridItemColour) = False Then Return False
        If Value.BackgroundColour.Equals(_BackgroundColour) = False Then Return False
        If Value.ButtonColour.Equals(_ButtonColour) = False Then Return False
        If Value.ButtonPrefix <> _ButtonPrefix Then Return False
        If Value.CheckBoxPrefix <> _CheckBoxPrefix Then Return False
        If Value.ComboBoxPrefix <> _ComboBoxPrefix Then Return False
        If Value.DatePickerPrefix <> _DatePickerPrefix Then Return False
        If Value.FormPrefix <> _FormPrefix Then Return False
        If Value.GridCaptionColour.Equals(_GridCaptionColour) = False Then Return False
        If Value.GridPrefix <> _GridPrefix Then Return False
        If Value.ImagePrefix <> _ImagePrefix Then Return False
        If Value.LabelPrefix <> _LabelPrefix Then Return False
        ' The String <> operator treats Nothing and "" as equal, so an unset LogoFilename matches
        ' an empty one.
        If Value.LogoFilename <> _LogoFilename Then Return False
        If Value.LogoTransparencyColour.Equals(_LogoTransparencyColour) = False Then Return False
        If Value.MenuPrefix <> _MenuPrefix Then Return False
        If Value.ShowGUIDsinInterface <> _ShowGUIDs Then Return False
        If Value.TextBoxPrefix <> _TextBoxPrefix Then Return False
        If Value.HorizontalScrollBarPrefix <> _HorizontalScrollBarPrefix Then Return False
        If Value.VerticalScrollBarPrefix <> _VerticalScrollBarPrefix Then Return False
        If Value.PanelPrefix <> _PanelPrefix Then Return False

        ' Assigning to the function name sets the return value; the code only reaches here when
        ' none of the comparisons differed.
        Equals = True

    End Function

    ''' <summary>
    ''' Accepts Nothing and the empty string without checks. Otherwise it rejects a leading digit,
    ''' then requires every character to be an ASCII letter, digit or underscore. At the first
    ''' failure it throws ArgumentException, with PrefixName in the message.
    ''' </summary>
    Private Sub CheckPrefix(ByVal Prefix As String, ByVal PrefixName As String)

        Dim ch As Char

        If Prefix Is Nothing Then Exit Sub
        If Prefix = "" Then Exit Sub

        ' Codes 48 to 57 are the digits 0 to 9, and Mid is 1-based, so this tests the first
        ' character; for example 2col fails here.
        If Asc(Mid(Prefix, 1, 1)) > 47 AndAlso Asc(Mid(Prefix, 1, 1)) < 58 Then Throw New ArgumentException("The variable prefix for " & PrefixName & " contains invalid characters as it starts with a number")

        ' Digits are allowed after the first position, so txt2 passes while my-box fails at the
        ' hyphen, code 45.
        For Each ch In Prefix

            ' The accepted ranges are 97 to 122 for a to z, 65 to 90 for A to Z, 95 for the
            ' underscore and 48 to 57 for digits; non-ASCII letters such as é fall outside them.
            If Asc(ch) > 96 AndAlso Asc(ch) < 123 Then Continue For
            If Asc(ch) > 64 AndAlso Asc(ch) < 91 Then Continue For
            If Asc(ch) = 95 Then Continue For
            If Asc(ch) > 47 AndAlso Asc(ch) < 58 Then Continue For

            ' The code reaches this throw only when the current character matched none of the
            ' accepted ranges.
            Throw New ArgumentException("The variable prefix for " & PrefixName & " contains invalid characters")
        Next

    End Sub

End Class
End Namespace
