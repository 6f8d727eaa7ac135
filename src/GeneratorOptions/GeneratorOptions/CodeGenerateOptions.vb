' Holds the settings a code generator reads: prefixes for variables of each data type, a
' member-variable prefix, a user name for comment headers, and on/off switches for strong types,
' converters, comment headers, derived parameters and remoting. Each prefix setter sends its value
' through DoCheck before storing it, so a rejected value raises ArgumentException and the previous
' value stays in place. GetXML turns the current field values into a series of option elements.
' Clone builds a new instance by passing each value through the public setters, and Equals
' compares all nineteen settings one at a time.
Imports System.ComponentModel.Design.Serialization
Imports System.ComponentModel
Imports System.ComponentModel.Design

Namespace GeneratorOptions

    ''' <summary>
    ''' TypeDescriptor.GetConverter on this type returns the named converter, so property grids and
    ''' designer serialization use it instead of the default object converter.
    ''' </summary>
    <TypeConverterAttribute(GetType(Generator.OptionConverters.CodeGenerateOptionsConverter))> _
    Public Class CodeGenerateOptions

        ''' <summary>
        ''' These initial values are what every new instance starts with, including the one Clone
        ''' creates before copying. Each default prefix begins with a letter and holds only letters
        ''' and digits, so all of them would pass DoCheck.
        ''' </summary>
        Private _objectPrefix As String = "o"
        Private _stringPrefix As String = "s"
        Private _int16Prefix As String = "i16"
        Private _int32Prefix As String = "i32"
        Private _int64Prefix As String = "i64"
        Private _singlePrefix As String = "sin"
        Private _doublePrefix As String = "d"
        Private _bytePrefix As String = "byt"
        Private _booleanPrefix As String = "b"
        Private _datePrefix As String = "dt"
        ''' <summary>
        ''' The member-variable prefix is kept separate from the per-type prefixes, so one name
        ''' could carry both, for example "m" followed by a type prefix.
        ''' </summary>
        Private _memberVariablePrefix As String = "m"
        ''' <summary>
        ''' The Boolean switches have no setter validation, so any True or False value is stored as
        ''' given.
        ''' </summary>
        Private _useTypes As Boolean = True
        Private _useComments As Boolean = True
        Private _useDeriveParameters As Boolean = True
        ''' <summary>
        ''' The user name is the only free-text setting: its setter performs no character check.
        ''' </summary>
        Private _userName As String = "CG Pro"
        Private _enumPrefix As String = "e"
        Private _useRemoting As Boolean = False
        Private _linkPrefix As String = "lnk"
        Private _createConverters As Boolean = True

        ''' <summary>
        ''' These attributes only control how a designer grid shows the property. The stored
        ''' starting value comes from the field initializer, not from DefaultValue.
        ''' </summary>
        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property ObjectPrefix() As String
            Get
                Return _objectPrefix
            End Get
            Set(ByVal Value As String)
                ' The check runs before the assignment. If DoCheck throws, _objectPrefix keeps its
                ' old value and the object stays consistent.
                DoCheck(Value, "Object")
                _objectPrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property StringPrefix() As String
            Get
                Return _stringPrefix
            End Get
            Set(ByVal Value As String)
                ' The second argument only labels the error message. For example, setting "1s"
                ' here raises "The variable prefix for String contains invalid characters as it
                ' starts with a number".
                DoCheck(Value, "String")
                _stringPrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property Int16Prefix() As String
            Get
                Return _int16Prefix
            End Get
            Set(ByVal Value As String)
                ' The default "i16" passes because digits are only refused in the first position.
                DoCheck(Value, "Int16")
                _int16Prefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property Int32Prefix() As String
            Get
                Return _int32Prefix
            End Get
            Set(ByVal Value As String)
                ' The setters for the Int32 and Int64 prefixes follow the same check-then-assign
                ' order as every other prefix setter.
                DoCheck(Value, "Int32")
                _int32Prefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property Int64Prefix() As String
            Get
                Return _int64Prefix
            End Get
            Set(ByVal Value As String)
                DoCheck(Value, "Int64")
                _int64Prefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property SinglePrefix() As String
            Get
                Return _singlePrefix
            End Get
            Set(ByVal Value As String)
                ' The default "sin" and any replacement must still start with a letter or
                ' underscore.
                DoCheck(Value, "Single")
                _singlePrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property DoublePrefix() As String
            Get
                Return _doublePrefix
            End Get
            Set(ByVal Value As String)
                DoCheck(Value, "Double")
                _doublePrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property BytePrefix() As String
            Get
                Return _bytePrefix
            End Get
            Set(ByVal Value As String)
                ' Setting Nothing skips DoCheck's tests and stores Nothing. GetXML then writes
                ' that option with an empty value.
                DoCheck(Value, "Byte")
                _bytePrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property BooleanPrefix() As String
            Get
                Return _booleanPrefix
            End Get
            Set(ByVal Value As String)
                DoCheck(Value, "Boolean")
                _booleanPrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property DatePrefix() As String
            Get
                Return _datePrefix
            End Get
            Set(ByVal Value As String)
                ' An empty string is accepted, so no prefix is placed before date variables.
                DoCheck(Value, "Date")
                _datePrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property MemberVariablePrefix() As String
            Get
                Return _memberVariablePrefix
            End Get
            Set(ByVal Value As String)
                ' The title "Member variable" appears inside the error text, for example "The
                ' variable prefix for Member variable contains invalid characters".
                DoCheck(Value, "Member variable")
                _memberVariablePrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This tells the generator to create strong variable types for eligible fields"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property UseTypes() As Boolean
            Get
                Return _useTypes
            End Get
            Set(ByVal Value As Boolean)
                ' UseTypes is written out under the id "use types". Concatenating a Boolean gives
                ' "True" or "False" in the value element.
                _useTypes = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This tells the generator to implement the IConvertible interface and override all the necessary methods on the strong type objects"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property CreateConverters() As Boolean
            Get
                Return _createConverters
            End Get
            Set(ByVal Value As Boolean)
                ' CreateConverters appears in GetXML, Clone and Equals like every other setting,
                ' so adding a new setting means updating all three methods.
                _createConverters = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This tells the generator to place a comment block before each class, function or procedure generated"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property UseCommentHeaders() As Boolean
            Get
                Return _useComments
            End Get
            Set(ByVal Value As Boolean)
                ' The property is named UseCommentHeaders, but its field is _useComments and its
                ' GetXML id is "use comments", so the three names do not match.
                _useComments = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This tells the generator to use derive parameters when calling a SQL method"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property UseDeriveParameters() As Boolean
            Get
                Return _useDeriveParameters
            End Get
            Set(ByVal Value As Boolean)
                _useDeriveParameters = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This user name will be placed within the commnt blocks if you have elected to use them"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property GenerationUserName() As String
            Get
                Return _userName
            End Get
            Set(ByVal Value As String)
                ' Any string is stored here, including Nothing or text with angle brackets or
                ' ampersands. This is why GetXML escapes only this value.
                _userName = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property EnumPrefix() As String
            Get
                Return _enumPrefix
            End Get
            Set(ByVal Value As String)
                ' In GetXML the enum prefix is written under the id "enum variable prefix", not
                ' "enum prefix".
                DoCheck(Value, "Enum")
                _enumPrefix = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This tells the generator to create strong variable types for eligible fields"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property UseRemoting() As Boolean
            Get
                Return _useRemoting
            End Get
            Set(ByVal Value As Boolean)
                ' Remoting defaults to False, unlike the other switches, which start as True.
                _useRemoting = Value
            End Set
        End Property

        <DefaultValue(""), _
        Category("Code Generation Options"), _
        DescriptionAttribute("This character combination will be placed before any variable generated of this type"), _
        ReadOnlyAttribute(False), _
        Bindable(False), _
        Browsable(True), _
        DesignOnly(False)> _
        Public Property LinkPrefix() As String
            Get
                Return _linkPrefix
            End Get
            Set(ByVal Value As String)
                ' LinkPrefix is the last setting written by GetXML and is still checked like the
                ' type prefixes.
                DoCheck(Value, "Link")
                _linkPrefix = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the result by appending one fixed line per setting, in a fixed order, with no
        ''' root element. A caller that needs a complete document has to wrap the lines itself. With
        ''' the defaults, the first line is a tab, then &lt;option&gt;&lt;id&gt;object
        ''' prefix&lt;/id&gt;&lt;value&gt;o&lt;/value&gt;&lt;/option&gt;, then CRLF.
        ''' </summary>
        Public Function GetXML() As String
            Dim XMLResponse As String
            ' Each line starts with a tab and ends with CRLF. Values other than the user name are
            ' inserted as they stand, without escaping. Prefixes set through their properties can only hold letters,
            ' digits and underscores, so they cannot break the markup.
            XMLResponse = vbTab & "<option><id>" & "object prefix" & "</id><value>" & _objectPrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "string prefix" & "</id><value>" & _stringPrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "int16 prefix" & "</id><value>" & _int16Prefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "int32 prefix" & "</id><value>" & _int32Prefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "int64 prefix" & "</id><value>" & _int64Prefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "single prefix" & "</id><value>" & _singlePrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "double prefix" & "</id><value>" & _doublePrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "byte prefix" & "</id><value>" & _bytePrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "boolean prefix" & "</id><value>" & _booleanPrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "date prefix" & "</id><value>" & _datePrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "member variable prefix" & "</id><value>" & _memberVariablePrefix & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "enum variable prefix" & "</id><value>" & _enumPrefix & "</value></option>" & vbCrLf
            ' Boolean fields are turned into text by string concatenation, producing "True" or
            ' "False" rather than a lowercase XML boolean.
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "use types" & "</id><value>" & _useTypes & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "create converters" & "</id><value>" & _createConverters & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "use comments" & "</id><value>" & _useComments & "</value></option>" & vbCrLf
            ' SecurityElement.Escape replaces the characters <, >, &, quote and apostrophe with
            ' entity references. For example, "A&B" is written as "A&amp;B", so a free-text name
            ' cannot break the element structure.
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "username" & "</id><value>" & System.Security.SecurityElement.Escape(_userName) & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "use derive parameters" & "</id><value>" & _useDeriveParameters & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "use remoting" & "</id><value>" & _useRemoting & "</value></option>" & vbCrLf
            XMLResponse = XMLResponse & vbTab & "<option><id>" & "link prefix" & "</id><value>" & _linkPrefix & "</value></option>" & vbCrLf

            Return XMLResponse

        End Function

        ''' <summary>
        ''' The copy goes through the public setters rather than the fields, so DoCheck runs again
        ''' on each prefix. Because the source values already passed the same check or are the
        ''' defaults, those setters do not throw here. Strings are immutable, so sharing the
        ''' references leaves the copy independent of the original.
        ''' </summary>
        Public Function Clone() As CodeGenerateOptions
            Dim newOptions As New CodeGenerateOptions

            newOptions.BooleanPrefix = _booleanPrefix
            newOptions.BytePrefix = _bytePrefix
            newOptions.DatePrefix = _datePrefix
            newOptions.DoublePrefix = _doublePrefix
            newOptions.EnumPrefix = _enumPrefix
            newOptions.GenerationUserName = _userName
            newOptions.Int16Prefix = _int16Prefix
            newOptions.Int32Prefix = _int32Prefix
            newOptions.Int64Prefix = _int64Prefix
            newOptions.MemberVariablePrefix = _memberVariablePrefix
            newOptions.ObjectPrefix = _objectPrefix
            newOptions.SinglePrefix = _singlePrefix
            newOptions.StringPrefix = _stringPrefix
            newOptions.UseCommentHeaders = _useComments
            newOptions.UseTypes = _useTypes
            newOptions.UseDeriveParameters = _useDeriveParameters
            newOptions.UseRemoting = _useRemoting
            newOptions.LinkPrefix = _linkPrefix
            newOptions.CreateConverters = _createConverters

            ' Assigning to the function name sets the return value, just like Return newOptions.
            Clone = newOptions
        End Function

        ''' <summary>
        ''' This is an overload taking CodeGenerateOptions, not an override of
        ''' Object.Equals(Object). Collections and any code calling Object.Equals still compare by
        ''' reference, and GetHashCode is unchanged. A Nothing argument raises
        ''' NullReferenceException on the first property read.
        ''' </summary>
        Public Function Equals(ByVal Value As CodeGenerateOptions) As Boolean
            ' Uses VB string inequality, so a prefix holding Nothing compares equal to one holding
            ' an empty string.
            If Value.BooleanPrefix <> _booleanPrefix Then Return False
            If Value.BytePrefix <> _bytePrefix Then Return False
            If Value.DatePrefix <> _datePrefix Then Return False
            If Value.DoublePrefix <> _doublePrefix Then Return False
            If Value.EnumPrefix <> _enumPrefix Then Return False
            If Value.GenerationUserName <> _userName Then Return False
            If Value.Int16Prefix <> _int16Prefix Then Return False
            If Value.Int32Prefix <> _int32Prefix Then Return False
            If Value.Int64Prefix <> _int64Prefix Then Return False
            If Value.MemberVariablePrefix <> _memberVariablePrefix Then Return False
            If Value.ObjectPrefix <> _objectPrefix Then Return False
            If Value.SinglePrefix <> _singlePrefix Then Return False
            If Value.StringPrefix <> _stringPrefix Then Return False
            ' Boolean settings are compared directly. The first difference found returns False,
            ' and the remaining checks are skipped.
            If Value.UseCommentHeaders <> _useComments Then Return False
            If Value.UseTypes <> _useTypes Then Return False
            If Value.UseDeriveParameters <> _useDeriveParameters Then Return False
            If Value.UseRemoting <> _useRemoting Then Return False
            If Value.LinkPrefix <> _linkPrefix Then Return False
            If Value.CreateConverters <> _createConverters Then Return False

            ' True is returned only after all nineteen settings match.
            Return True
        End Function

        ''' <summary>
        ''' Validates a candidate prefix and throws ArgumentException with Title in the message.
        ''' Returning normally means the value is accepted. Nothing and the empty string return
        ''' without any check.
        ''' </summary>
        Private Sub DoCheck(ByVal Value As String, ByVal Title As String)
            If Value IsNot Nothing Then
                If Value = "" Then Exit Sub

                ' Mid is 1-based, so this reads the first character. Codes 48 through 57 are the
                ' characters '0' to '9', so "9a" fails here with the "starts with a number"
                ' message.
                If Asc(Mid(Value, 1, 1)) > 47 AndAlso _
                Asc(Mid(Value, 1, 1)) < 58 Then
                    Throw New ArgumentException("The variable prefix for " & Title & " contains invalid characters as it starts with a number")
                End If

                Dim Ch As Char

                ' The loop checks every character again, including the first. A first character
                ' that is not a digit still has to be a letter or an underscore, so "-a" fails in
                ' this loop rather than in the earlier test.
                For Each Ch In Value
                    Select Case Asc(Ch)
                        ' Empty Case branches accept a character by doing nothing. Only ASCII
                        ' letters, the underscore and digits get through, so an accented letter or
                        ' a space reaches Case Else. For example, "_a1" passes, while "m-" throws
                        ' at the hyphen.
                        Case Asc("a") To Asc("z")
                        Case Asc("A") To Asc("Z")
                        Case Asc("_")
                        Case Asc("0") To Asc("9")
                        Case Else
                            ' This message does not name the offending character, only the prefix
                            ' title.
                            Throw New ArgumentException("The variable prefix for " & Title & " contains invalid characters")
                    End Select
                Next
            End If
        End Sub

    End Class
End Namespace
