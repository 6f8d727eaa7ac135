Imports System.ComponentModel

Namespace Generator.TypeConverters
    ''' <summary>
    ''' Lets the property grid show the application version as an expandable entry and accept it as
    ''' Major.Minor.Build.Private text.
    ''' </summary>
    Friend Class ApplicationVersionConverter
        Inherits ExpandableObjectConverter

        ''' <summary>
        ''' Converts between GeneratorOptions.ApplicationVersion and text: CanConvertFrom admits
        ''' strings, ConvertFrom splits dotted text into the four Short fields of a new
        ''' ApplicationVersion, and ConvertTo builds text from the value's own ToString. Other
        ''' source or destination types fall through to ExpandableObjectConverter, which supplies
        ''' the expandable sub-properties.
        ''' </summary>
        Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Try
                    Dim d() As String = Split(CType(value, String), ".")
                    Dim version As New GeneratorOptions.ApplicationVersion
                    ' CShort rejects non-numeric parts and values outside -32768..32767, such as
                    ' "40000".
                    version.Major = CShort(d(0))
                    version.Minor = CShort(d(1))
                    version.Build = CShort(d(2))
                    version.Private = CShort(d(3))
                    Return version
                Catch e As Exception
                    Throw New ArgumentException("Can not convert '" & CType(value, String) & "' to type Application Version")
                End Try
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is GeneratorOptions.ApplicationVersion Then
                ' Edited text round-trips only if ToString yields four dot-separated numbers.
                Return value.ToString
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class
End Namespace
