' Holds the generator's namespace settings: a flag for whether generated code uses namespaces, and
' the names for four layers (data access layer, data layer, types and facia layer). Each name
' setter first runs CheckNameSpace and stores the value only if no exception is thrown, so a
' rejected name leaves the previous one in place. GetXML writes the current values as option
' entries, Clone copies them into a new instance through the validating setters, and Equals
' compares the same five settings.
Option Explicit On 
Option Strict On

Imports System.Windows.Forms
Imports System.ComponentModel
Imports Generator.OptionConverters


Namespace GeneratorOptions
<TypeConverter(GetType(NamespacesConverter))> _
Public Class NameSpaces

    Private useNameSpaces As Boolean = True

    ''' <summary>
    ''' These initial names never pass through CheckNameSpace, but they consist only of letters and
    ''' so would pass it.
    ''' </summary>
    Private dalNameSpace As String = "DataAccessLayer"
    Private dlNameSpace As String = "DataLayer"
    Private tNameSpace As String = "Types"
    Private fNameSpace As String = "FaciaLayer"

    <DescriptionAttribute("This tells the generator whether to use namespaces in the generated code"), DefaultValueAttribute(True), CategoryAttribute("Name Spaces"), BrowsableAttribute(True), ReadOnlyAttribute(False), BindableAttribute(False), DesignOnlyAttribute(False)> _
    Public Property UseNamesSpaces() As Boolean
        Get
            Return Me.useNameSpaces
        End Get
        Set(ByVal Value As Boolean)
            Me.useNameSpaces = Value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the namespace for the Data Access Layer"), DefaultValueAttribute(""), CategoryAttribute("Name Spaces"), BrowsableAttribute(True), ReadOnlyAttribute(False), BindableAttribute(False), DesignOnlyAttribute(False)> _
    Public Property DataAccessLayerNameSpace() As String
        Get
            Return Me.dalNameSpace
        End Get
        Set(ByVal Value As String)
            ' Validation runs before the assignment, so if it throws the field keeps its old
            ' value; the second argument only names the layer in the error text.
            CheckNameSpace(Value, "DataAccessLayer")
            Me.dalNameSpace = Value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the namespace for the Data Layer"), DefaultValueAttribute(""), CategoryAttribute("Name Spaces"), BrowsableAttribute(True), ReadOnlyAttribute(False), BindableAttribute(False), DesignOnlyAttribute(False)> _
    Public Property DataLayerNameSpace() As String
        Get
            Return Me.dlNameSpace
        End Get
        Set(ByVal Value As String)
            CheckNameSpace(Value, "DataLayer")
            Me.dlNameSpace = Value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the namespace for the Types"), DefaultValueAttribute(""), CategoryAttribute("Name Spaces"), BrowsableAttribute(True), ReadOnlyAttribute(False), BindableAttribute(False), DesignOnlyAttribute(False)> _
    Public Property TypesNameSpace() As String
        Get
            Return Me.tNameSpace
        End Get
        Set(ByVal Value As String)
            CheckNameSpace(Value, "Types")
            Me.tNameSpace = Value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the namespace for the Facia Layer"), DefaultValueAttribute(""), CategoryAttribute("Name Spaces"), BrowsableAttribute(True), ReadOnlyAttribute(False), BindableAttribute(False), DesignOnlyAttribute(False)> _
    Public Property FaciaLayerNameSpace() As String
        Get
            Return Me.fNameSpace
        End Get
        Set(ByVal Value As String)
            CheckNameSpace(Value, "FaciaLayer")
            Me.fNameSpace = Value
        End Set
    End Property

    Public Function GetXML() As String
        Dim result As String

        result = vbTab + "<option><id>use namespaces</id><value>" + Me.useNameSpaces.ToString + "</value></option>" + vbCrLf
        ' Values are concatenated as stored. For ASCII input the setters admit only letters,
        ' digits and underscore, none of which need XML escaping, and a Nothing name becomes an
        ' empty value.
        result += vbTab + "<option><id>data access layer namespace</id><value>" + dalNameSpace + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>data layer namespace</id><value>" + dlNameSpace + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>types namespace</id><value>" + tNameSpace + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>facia layer namespace</id><value>" + fNameSpace + "</value></option>" + vbCrLf
        Return result
    End Function

    ''' <summary>
    ''' Assigning through the setters runs CheckNameSpace again on values that either already passed
    ''' it or are the letter-only initial names, so the copy does not throw.
    ''' </summary>
    Public Function Clone() As NameSpaces
        Dim result As New NameSpaces

        result.DataAccessLayerNameSpace = dalNameSpace
        result.DataLayerNameSpace = dlNameSpace
        result.FaciaLayerNameSpace = fNameSpace
        result.TypesNameSpace = tNameSpace
        result.UseNamesSpaces = useNameSpaces

        Return result
    End Function

    ''' <summary>
    ''' Returns False at the first differing setting. Nothing and an empty name compare equal under
    ''' the Visual Basic string operators, and Value must not be Nothing because its properties are
    ''' read directly.
    ''' </summary>
    Public Function Equals(ByVal Value As NameSpaces) As Boolean

        If Value.DataAccessLayerNameSpace <> dalNameSpace Then
            Return False
        End If


        If Value.DataLayerNameSpace <> dlNameSpace Then
            Return False
        End If

        If Value.FaciaLayerNameSpace <> fNameSpace Then
            Return False
        End If

        If Value.TypesNameSpace <> tNameSpace Then
            Return False
        End If

        If Not (Value.UseNamesSpaces = Me.useNameSpaces) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Nothing and the empty string are accepted without checks. Otherwise the first character must
    ''' not be a digit, and each character must be a digit, an ASCII letter or an underscore; the
    ''' first character that breaks these rules throws an ArgumentException naming nsName. For
    ''' example, A.B fails at the dot, and 2Data fails on its leading digit before the loop runs.
    ''' </summary>
    Private Sub CheckNameSpace(ByVal ns As String, ByVal nsName As String)

        If ns Is Nothing Then
        ElseIf ns = "" Then
        ElseIf Asc(Microsoft.VisualBasic.Left(ns, 1)) > 47 And Asc(Microsoft.VisualBasic.Left(ns, 1)) < 58 Then
            Throw New ArgumentException("The variable prefix for " + nsName + " contains invalid characters as it starts with a number")
        Else
            Dim i As Char

            ' The nested cases split each character code into bands: up to 47 rejected, 48 to 57
            ' kept, 58 to 64 rejected, 65 to 90 kept, 91 to 96 rejected except 95, 97 to 122 kept,
            ' and 123 upward rejected.
            For Each i In ns
                Select Case Asc(i)
                    Case Is <= 96
                        Select Case Asc(i)
                            Case Is <= 64
                                Select Case Asc(i)
                                    Case Is <= 47
                                        Throw New ArgumentException("The " + nsName + " namespace contains invalid characters")
                                    Case Is >= 58
                                        Throw New ArgumentException("The " + nsName + " namespace contains invalid characters")
                                    Case Else
                                End Select
                            Case Is >= 91
                                Select Case Asc(i)
                                    ' Code 95 is the underscore, the only character allowed
                                    ' between the upper case and lower case letter ranges.
                                    Case Is = 95
                                    Case Else
                                        Throw New ArgumentException("The " + nsName + " namespace contains invalid characters")
                                End Select
                            Case Else
                        End Select
                    Case Is >= 123
                        Throw New ArgumentException("The " + nsName + " namespace contains invalid characters")
                    Case Else
                End Select
            Next

        End If
    End Sub

End Class
End Namespace
