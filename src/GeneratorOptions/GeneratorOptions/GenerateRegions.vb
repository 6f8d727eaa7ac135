' Holds the settings that tell the code generator whether to wrap generated members in regions and
' what to call each region: one flag and nine names, each kept in a private field behind a
' property that carries property-grid attributes. The property setters store values unchecked.
' GetXML turns the current values into option entries, Clone copies them into a fresh instance
' through the same setters, and Equals compares them one by one. Clone and Equals cover the same
' ten settings, so a clone compares equal to its source, and a new region name has to be added to
' all three methods to keep that true.
Option Explicit On 
Option Strict On
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Imports Generator.TypeConverters

Namespace GeneratorOptions
''' <summary>
''' TypeDescriptor-based code, such as the property grid, uses RegionsConverter for this type
''' instead of the default converter.
''' </summary>
<TypeConverter(GetType(RegionsConverter))> _
Public Class GenerateRegions
    Private useReg As Boolean = True
    ''' <summary>
    ''' These are the names a new instance starts with; Clone overwrites every one of them, so they
    ''' matter only for instances built directly. Each is non-empty while its property declares an
    ''' empty DefaultValue, so a fresh instance already differs from each declared name default.
    ''' </summary>
    Private constructorRN As String = "Constructors"
    Private destructorRN As String = "Destructors"
    Private memberVarRN As String = "Member Variables"
    Private propertiesRN As String = "Properties"
    Private methodsRN As String = "Methods"
    Private assertsRN As String = "Asserts"
    Private overridesRN As String = "Overrides"
    Private eventHandlersRN As String = "Event Handlers"
    Private constantsRN As String = "Constants"


    ''' <summary>
    ''' Every name property in this class declares an empty string as its DefaultValue. The property grid
    ''' therefore treats a name as default only when it is empty; this Boolean declares True, its
    ''' initial value.
    ''' </summary>
    <DescriptionAttribute("This tells the generator whether to use regions in the generated code"), DefaultValueAttribute(True), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
    Public Property UseRegions() As Boolean
        Get
            Return useReg
        End Get
        Set(ByVal value As Boolean)
            useReg = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other name properties here, the setter stores the value as given with no
    ''' validation, so Nothing, an empty string, spaces and XML-special characters are all accepted;
    ''' GetXML handles the special characters only when writing output.
    ''' </summary>
    <DescriptionAttribute("This tells the generator what name to assign to the region for constructors"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
    Public Property ConstructorRegionName() As String
        Get
            Return constructorRN
        End Get
        Set(ByVal value As String)
            constructorRN = value
        End Set
    End Property
    <DescriptionAttribute("This tells the generator what name to assign to the region for destructors"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
        Public Property DestructorRegionName() As String
        Get
            Return destructorRN
        End Get
        Set(ByVal value As String)
            destructorRN = value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the region for member variables"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
        Public Property MemberVariableRegionName() As String
        Get
            Return memberVarRN
        End Get
        Set(ByVal value As String)
            memberVarRN = value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the region for properties"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
        Public Property PropertiesRegionName() As String
        Get
            Return propertiesRN
        End Get
        Set(ByVal value As String)
            propertiesRN = value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the region for methods"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
        Public Property MethodRegionName() As String
        Get
            Return methodsRN
        End Get
        Set(ByVal value As String)
            methodsRN = value
        End Set
    End Property
    <DescriptionAttribute("This tells the generator what name to assign to the region for assert methods"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
    Public Property AssertsRegionName() As String
        Get
            Return assertsRN
        End Get
        Set(ByVal value As String)
            assertsRN = value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the region for override methods"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
    Public Property OverridesRegionName() As String
        Get
            Return overridesRN
        End Get
        Set(ByVal value As String)
            overridesRN = value
        End Set
    End Property

    <DescriptionAttribute("This tells the generator what name to assign to the region for constants"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
    Public Property ConstantsRegionName() As String
        Get
            Return constantsRN
        End Get
        Set(ByVal value As String)
            constantsRN = value
        End Set
    End Property
    <DescriptionAttribute("This tells the generator what name to assign to the region for event handling methods"), DefaultValueAttribute(""), CategoryAttribute("Regions"), DesignOnlyAttribute(False), ReadOnlyAttribute(False), BrowsableAttribute(True), BindableAttribute(False)> _
        Public Property EventHandlerRegionName() As String
        Get
            Return eventHandlersRN
        End Get
        Set(ByVal value As String)
            eventHandlersRN = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one option entry per setting, with no enclosing element. Each line starts with a tab
    ''' and ends with CR LF. Names are escaped for XML, and a Nothing name comes out as an
    ''' empty value.
    ''' </summary>
    Public Function GetXML() As String
        Dim result As String

        ' Boolean.ToString writes the flag as True or False, so with the initial values this first
        ' entry carries the value True.
        result = vbTab + "<option><id>use regions</id><value>" + Me.useReg.ToString + "</value></option>" + vbCrLf
        ' Escape replaces the XML-special characters with entities, so a name entered as A&B is
        ' written as A&amp;B and cannot break the surrounding element.
        result += vbTab + "<option><id>constructor region name</id><value>" + System.Security.SecurityElement.Escape(constructorRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>destructor region name</id><value>" + System.Security.SecurityElement.Escape(destructorRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>member variable region name</id><value>" + System.Security.SecurityElement.Escape(memberVarRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>properties region name</id><value>" + System.Security.SecurityElement.Escape(propertiesRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>methods region name</id><value>" + System.Security.SecurityElement.Escape(methodsRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>asserts region name</id><value>" + System.Security.SecurityElement.Escape(assertsRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>overrides region name</id><value>" + System.Security.SecurityElement.Escape(overridesRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>event handler region name</id><value>" + System.Security.SecurityElement.Escape(eventHandlersRN) + "</value></option>" + vbCrLf
        result += vbTab + "<option><id>constants region name</id><value>" + System.Security.SecurityElement.Escape(constantsRN) + "</value></option>" + vbCrLf

        Return result

    End Function

    ''' <summary>
    ''' Builds a new instance and assigns each of the ten settings through its public setter;
    ''' because those setters do no checking, every value, Nothing included, is copied exactly.
    ''' Strings are immutable, so source and copy sharing the same string objects cannot affect each
    ''' other.
    ''' </summary>
    Public Function Clone() As GenerateRegions
        Dim result As New GenerateRegions
        result.AssertsRegionName = assertsRN
        result.ConstructorRegionName = constructorRN
        result.DestructorRegionName = destructorRN
        result.EventHandlerRegionName = eventHandlersRN
        result.MemberVariableRegionName = memberVarRN
        result.MethodRegionName = methodsRN
        result.OverridesRegionName = overridesRN
        result.PropertiesRegionName = propertiesRN
        result.UseRegions = useReg
        result.ConstantsRegionName = constantsRN

        Return result
    End Function

    ''' <summary>
    ''' Checks the same ten settings that Clone copies and returns False at the first one that
    ''' differs. The Visual Basic string operators treat Nothing and an empty string as equal, so a
    ''' name set to Nothing matches one set to "". Value's properties are read without a Nothing
    ''' check, so the argument must be an instance. This overload takes GenerateRegions, so a call
    ''' typed as Object still goes to the inherited Object.Equals.
    ''' </summary>
    Public Function Equals(ByVal Value As GenerateRegions) As Boolean


        If Value.AssertsRegionName <> assertsRN Then
            Return False
        End If

        If Value.ConstructorRegionName <> constructorRN Then
            Return False
        End If

        If Value.DestructorRegionName <> destructorRN Then
            Return False
        End If

        If Value.EventHandlerRegionName <> eventHandlersRN Then
            Return False
        End If

        If Value.MemberVariableRegionName <> memberVarRN Then
            Return False
        End If

        If Value.MethodRegionName <> methodsRN Then
            Return False
        End If
        If Value.OverridesRegionName <> overridesRN Then
            Return False
        End If

        If Value.PropertiesRegionName <> propertiesRN Then
            Return False
        End If

        ' The flag is compared by value, so two separate instances with the same flag and equal
        ' names count as equal.
        If Not (Value.UseRegions = Me.useReg) Then
            Return False
        End If

        If Value.ConstantsRegionName <> constantsRN Then
            Return False
        End If

        Return True

    End Function

End Class
End Namespace
