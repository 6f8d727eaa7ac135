' Holds a four-part version number in 16-bit fields that can be edited through a property grid,
' written out as XML option lines, printed as a dotted string, copied and compared part by part.
' No member checks the values, so any Int16, including a negative one, is stored as given.
Option Strict On
Imports System.ComponentModel

Namespace GeneratorOptions
''' <summary>
''' The TypeConverter attribute tells component-model tools such as a PropertyGrid which converter
''' to use when showing or editing an instance.
''' </summary>
<TypeConverter(GetType(Generator.TypeConverters.ApplicationVersionConverter))> Public Class ApplicationVersion

    Private _Major As Int16
    Private _Minor As Int16
    Private _Build As Int16
    Private _Private As Int16

    <Description("Set the major part of version number")> Public Property Major() As Int16
        Get
            Return _Major
        End Get
        Set(ByVal Value As Int16)
            _Major = Value
        End Set
    End Property

    <Description("Set the minor part of version number")> Public Property Minor() As Int16
        Get
            Return _Minor
        End Get
        Set(ByVal Value As Int16)
            _Minor = Value
        End Set
    End Property

    <Description("Set the build part of version number")> Public Property Build() As Int16
        Get
            Return _Build
        End Get
        Set(ByVal Value As Int16)
            _Build = Value
        End Set
    End Property

    <Description("Set the private part of version number")> Public Property [Private]() As Int16
        Get
            Return _Private
        End Get
        Set(ByVal Value As Int16)
            _Private = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds four tab-indented option lines, each ending in a newline, with no enclosing root
    ''' element, so the caller must embed the fragment in its own XML.
    ''' </summary>
    Public Function GetXML() As String
        Dim X As String

        X = vbTab & "<option><id>major version</id><value>" & _Major.ToString & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>minor version</id><value>" & _Minor.ToString & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>build version</id><value>" & _Build.ToString & "</value></option>" & vbNewLine
        X = X & vbTab & "<option><id>private version</id><value>" & _Private.ToString & "</value></option>" & vbNewLine
        Return X

    End Function

    ''' <summary>
    ''' Joins the parts in Major.Minor.Build.Private order; for example 1, 2, 0 and 5 give 1.2.0.5.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _Major & "." & _Minor & "." & _Build & "." & _Private
    End Function

    Public Function Clone() As ApplicationVersion
        Clone = New ApplicationVersion
        Clone.Build = _Build
        Clone.Major = _Major
        Clone.Minor = _Minor
        Clone.Private = _Private
    End Function

    ''' <summary>
    ''' Overload comparing all four parts; Value must not be Nothing because its properties are read
    ''' directly.
    ''' </summary>
    Public Function Equals(ByVal Value As ApplicationVersion) As Boolean
        If Value.Build <> _Build Then Return False
        If Value.Major <> _Major Then Return False
        If Value.Minor <> _Minor Then Return False
        If Value.Private <> _Private Then Return False
        Return True
    End Function

End Class
End Namespace
