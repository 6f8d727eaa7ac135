' Four property-grid type converters that turn one dot-separated line of text into an options
' object from GeneratorOptions: region names, namespaces, SQL generation settings and code
' generation settings. Each ConvertFrom splits the text on ".", reads a fixed number of parts by
' position into a new options object, and reports any failure as an ArgumentException. Namespace
' parts are checked for spaces, and prefix parts are checked character by character by a private
' helper before they are stored. Because ExpandableObjectConverter is the base, each options
' object can also be expanded into its sub-properties, and any conversion not handled here goes to
' the base class.
#Region "Imports"

Imports System
Imports System.Data.SqlClient
Imports System.ComponentModel.Design
Imports System.ComponentModel


#End Region

Namespace Generator.TypeConverters
''' <summary>
''' Builds a GenerateRegions from nine dot-separated parts. Part 0 is the use-regions flag, and
''' parts 1 to 8 are the region names for constructors, destructors, member variables, methods,
''' properties, asserts, overrides and constants, in that order.
''' </summary>
Class RegionsConverter : Inherits System.ComponentModel.ExpandableObjectConverter

#Region "ExpandableObjectConverter implementation"
    ''' <summary>
    ''' Returns True for GenerateRegions as the destination type, and otherwise returns whatever the
    ''' base converter's check gives.
    ''' </summary>
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean

        If destinationType Is GetType(GeneratorOptions.GenerateRegions) Then
            Return True
        End If

        Return MyBase.CanConvertFrom(context, destinationType)

    End Function 'CanConvertTo

    ''' <summary>
    ''' String is the only source type added to the base ones, which is what lets typed text in the
    ''' property grid reach ConvertFrom.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)

    End Function 'CanConvertFrom

    ''' <summary>
    ''' Parses the text by position only: there are no names or keys, so the order of the parts in
    ''' the string decides which property each value fills.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' Is this a string?
        If TypeOf value Is String Then
            ' Any exception inside this block is replaced by one ArgumentException naming the
            ' input. That includes an index past the end of the array when fewer than nine parts
            ' are given, and a flag that cannot be cast to Boolean.
            Try

                Dim value2() As String
                ' Because the split is on ".", no region name can contain a dot.
                ' "True.Ctor.Dtor.Members.Methods.Props.Asserts.Overrides.Consts" gives indexes 0
                ' to 8, and any parts after index 8 are ignored.
                value2 = Split(CType(value, String), ".")

                If IsNothing(value2) = False Then


                    Dim SSO As GeneratorOptions.GenerateRegions
                    ' A new object is created on each call and returned as the converted value;
                    ' the object already shown in the grid is not changed here.
                    SSO = New GeneratorOptions.GenerateRegions

                    If IsNothing(value2(0)) = False Then
                        ' The Visual Basic Boolean conversion accepts text such as "True" or
                        ' "false". Other text throws, which ends up as the ArgumentException
                        ' below.
                        SSO.UseRegions = CType(value2(0), Boolean)
                    End If

                    If IsNothing(value2(1)) = False Then
                        SSO.ConstructorRegionName = value2(1)
                    End If

                    If IsNothing(value2(2)) = False Then
                        SSO.DestructorRegionName = (value2(2))
                    End If

                    If IsNothing(value2(3)) = False Then
                        SSO.MemberVariableRegionName = (value2(3))
                    End If

                    If IsNothing(value2(4)) = False Then
                        SSO.MethodRegionName = (value2(4))
                    End If

                    If IsNothing(value2(5)) = False Then
                        SSO.PropertiesRegionName = value2(5)
                    End If

                    If IsNothing(value2(6)) = False Then
                        SSO.AssertsRegionName = value2(6)
                    End If

                    If IsNothing(value2(7)) = False Then
                        SSO.OverridesRegionName = value2(7)
                    End If

                    If IsNothing(value2(8)) = False Then
                        SSO.ConstantsRegionName = value2(8)
                    End If
                    ' Reached only after all nine indexes have been read, so a successful result
                    ' always has every property set from the text.
                    Return SSO

                End If


            Catch e As Exception

                ' The rejected text is placed in the message so the user can see which input
                ' failed.
                Throw New ArgumentException("Can not convert '" + value + "' to type Region Options")

            End Try
        End If

        ' Values that are not strings fall through to the base converter unchanged.
        Return MyBase.ConvertFrom(context, culture, value)

    End Function 'ConvertFrom

    ''' <summary>
    ''' Handles only GenerateRegions to String; every other pairing goes to the base class.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Is the specified value of this object type?

        If destinationType Is GetType(String) AndAlso TypeOf value Is GeneratorOptions.GenerateRegions Then


            ' A GenerateRegions value shown as text becomes an empty string, so the collapsed
            ' entry displays nothing beside its name.
            Return ""
        End If

        ' Any other value or destination type uses the base conversion.
        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function 'ConvertTo
#End Region

End Class
End Namespace

Namespace Generator.OptionConverters
''' <summary>
''' Builds a NameSpaces object from five dot-separated parts. Part 0 is the use-namespaces flag, and
''' parts 1 to 4 are the data access layer, data layer, facia layer and types namespaces. Each part
''' is checked for spaces first.
''' </summary>
Class NamespacesConverter : Inherits System.ComponentModel.ExpandableObjectConverter

#Region "ExpandableObjectConverter implementation"
    ''' <summary>
    ''' Claims NameSpaces as a destination type; other types get the base converter's answer.
    ''' </summary>
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean

        If destinationType Is GetType(GeneratorOptions.NameSpaces) Then
            Return True
        End If

        Return MyBase.CanConvertFrom(context, destinationType)

    End Function 'CanConvertTo

    ''' <summary>
    ''' Only String is added as a source, so typed text in the grid is routed to ConvertFrom.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)

    End Function 'CanConvertFrom

    ''' <summary>
    ''' Every part, including the flag, passes CheckForSpaces before it is stored. A space anywhere
    ''' therefore fails with the specific namespace message rather than the generic one.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' Is this a string?
        If TypeOf value Is String Then
            Try

                Dim value2() As String
                ' With the split on ".", a dotted namespace such as "App.Data" becomes two parts
                ' and shifts every later field, so each part must be a single name.
                value2 = Split(CType(value, String), ".")

                If IsNothing(value2) = False Then


                    Dim SSO As GeneratorOptions.NameSpaces
                    SSO = New GeneratorOptions.NameSpaces

                    If IsNothing(value2(0)) = False Then
                        ' The space check runs before the Boolean cast, so " True" is rejected
                        ' with the space message even though the cast alone might have accepted
                        ' it.
                        CheckForSpaces(value2(0))
                        SSO.UseNamesSpaces = CType(value2(0), Boolean)
                    End If

                    If IsNothing(value2(1)) = False Then
                        CheckForSpaces(value2(1))
                        SSO.DataAccessLayerNameSpace = value2(1)
                    End If

                    If IsNothing(value2(2)) = False Then
                        CheckForSpaces(value2(2))
                        SSO.DataLayerNameSpace = (value2(2))
                    End If

                    If IsNothing(value2(3)) = False Then
                        CheckForSpaces(value2(3))
                        SSO.FaciaLayerNameSpace = (value2(3))
                    End If

                    If IsNothing(value2(4)) = False Then
                        CheckForSpaces(value2(4))
                        SSO.TypesNameSpace = (value2(4))
                    End If
                    ' Returned only once all five indexes have been read and checked.
                    Return SSO

                End If

            Catch ex As ArgumentException
                ' Rethrowing the ArgumentException unchanged keeps CheckForSpaces's message. This
                ' clause must stay above the general one, because Visual Basic uses the first
                ' Catch whose type matches.
                Throw
            Catch e As Exception
                ' Any other failure, such as fewer than five parts (an index error) or a flag that
                ' is not a Boolean, becomes this generic message.
                Throw New ArgumentException("Can not convert '" + value + "' to type Namespace Options")

            End Try
        End If

        ' Non-string input goes to the base converter.
        Return MyBase.ConvertFrom(context, culture, value)

    End Function 'ConvertFrom

    ''' <summary>
    ''' Only NameSpaces to String is handled here.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Is the specified value of this object type?

        If destinationType Is GetType(String) AndAlso TypeOf value Is GeneratorOptions.NameSpaces Then


            ' The collapsed NameSpaces entry shows an empty string as its text.
            Return ""
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function 'ConvertTo
#End Region


    ''' <summary>
    ''' InStr returns the 1-based position of the first space, or 0 when there is none. Any space
    ''' anywhere in the part throws; other whitespace such as tabs is not checked, and an empty part
    ''' passes.
    ''' </summary>
    Private Sub CheckForSpaces(ByVal NameSpaceString As String)
        If InStr(NameSpaceString, " ") > 0 Then
            Throw New ArgumentException("A namespace cannot contain space characters")
        End If
    End Sub


End Class
End Namespace

Namespace Generator.TypeConverters
''' <summary>
''' Builds a SQLGenerateOptions from 38 dot-separated parts. Prefix parts are validated by
''' CheckVariableString, and flag parts are cast to Boolean.
''' </summary>
Class SqlGenerateOptionsConverter : Inherits System.ComponentModel.ExpandableObjectConverter

#Region "ExpandableObjectConverter implementation"
    ''' <summary>
    ''' Reports SQLGenerateOptions as a supported destination; other types are decided by the base
    ''' converter.
    ''' </summary>
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean

        If destinationType Is GetType(GeneratorOptions.SQLGenerateOptions) Then
            Return True
        End If

        Return MyBase.CanConvertFrom(context, destinationType)

    End Function 'CanConvertTo

    ''' <summary>
    ''' String is the one added source type, letting grid text reach ConvertFrom.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)

    End Function 'CanConvertFrom

    ''' <summary>
    ''' The result is a new SQLGenerateOptions filled by position, or an ArgumentException if any
    ''' part is missing, badly formed or not a Boolean.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' Is this a string?
        If TypeOf value Is String Then
            Try

                Dim value2() As String
                ' Position map: 0 delete, 1 insert, 2 update, 3 select, 4 table and 5 procedure
                ' prefixes. Parts 6 to 11 are flags, parts 12 to 33 are the SQL type prefixes from
                ' big int to varchar, 34 is the use-procedures flag, 35 and 36 are the function
                ' and view prefixes, and 37 is the apply-defaults flag.
                value2 = Split(CType(value, String), ".")

                If IsNothing(value2) = False Then


                    Dim SSO As GeneratorOptions.SQLGenerateOptions
                    SSO = New GeneratorOptions.SQLGenerateOptions


                    If IsNothing(value2(0)) = False Then
                        ' Each prefix is validated before it is assigned, so the first bad part
                        ' stops the conversion and no object is returned.
                        CheckVariableString(value2(0), "delete procedure")
                        SSO.DeleteProcedurePrefix = value2(0)
                    End If

                    If IsNothing(value2(1)) = False Then
                        CheckVariableString(value2(1), "insert procedure")
                        SSO.InsertProcedurePrefix = (value2(1))
                    End If

                    ' Part 5 is read before parts 3 and 4 here, but only its position in the text
                    ' matters: the general procedure prefix is still the sixth part.
                    If IsNothing(value2(5)) = False Then
                        CheckVariableString(value2(5), "procedure")
                        SSO.ProcedurePrefix = value2(5)
                    End If

                    If IsNothing(value2(3)) = False Then
                        CheckVariableString(value2(3), "select procedure")
                        SSO.SelectProcedurePrefix = (value2(3))
                    End If

                    If IsNothing(value2(4)) = False Then
                        CheckVariableString(value2(4), "table")
                        SSO.TablePrefix = (value2(4))
                    End If

                    ' Part 2, the third in the text, is the update prefix, even though it is read
                    ' after parts 3 to 5.
                    If IsNothing(value2(2)) = False Then
                        CheckVariableString(value2(2), "update procedure")
                        SSO.UpdateProcedurePrefix = (value2(2))
                    End If

                    If IsNothing(value2(6)) = False Then
                        ' Parts 6 to 11 are flags for generating select, insert, update and delete
                        ' procedures, for using only keys as select filters, and for the parameter
                        ' variable prefix. They skip the character check and rely on the Boolean
                        ' cast alone.
                        SSO.GenerateSelectProcedures = CType(value2(6), Boolean)
                    End If

                    If IsNothing(value2(7)) = False Then
                        SSO.GenerateInsertProcedures = CType(value2(7), Boolean)
                    End If

                    If IsNothing(value2(8)) = False Then
                        SSO.GenerateUpdateProcedures = CType(value2(8), Boolean)
                    End If

                    If IsNothing(value2(9)) = False Then
                        SSO.GenerateDeleteProcedures = CType(value2(9), Boolean)
                    End If

                    If IsNothing(value2(10)) = False Then
                        SSO.OnlyUseKeysAsSelectFilters = CType(value2(10), Boolean)
                    End If

                    If IsNothing(value2(11)) = False Then
                        SSO.UseVariablePrefixForParameters = CType(value2(11), Boolean)
                    End If

                    If IsNothing(value2(12)) = False Then
                        ' Parts 12 to 33 each hold one prefix per SQL data type, each checked with
                        ' its own label so the error names the type.
                        CheckVariableString(value2(12), "big int prefix")
                        SSO.BigIntPrefix = (value2(12))
                    End If

                    If IsNothing(value2(13)) = False Then
                        CheckVariableString(value2(13), "binary prefix")
                        SSO.BinaryPrefix = (value2(13))
                    End If

                    If IsNothing(value2(14)) = False Then
                        CheckVariableString(value2(14), "bit prefix")
                        SSO.BitPrefix = (value2(14))
                    End If

                    If IsNothing(value2(15)) = False Then
                        CheckVariableString(value2(15), "char prefix")
                        SSO.CharPrefix = (value2(15))
                    End If

                    If IsNothing(value2(16)) = False Then
                        CheckVariableString(value2(16), "date time prefix")
                        SSO.DateTimePrefix = (value2(16))
                    End If

                    If IsNothing(value2(17)) = False Then
                        CheckVariableString(value2(17), "decimal prefix")
                        SSO.DecimalPrefix = (value2(17))
                    End If

                    If IsNothing(value2(18)) = False Then
                        CheckVariableString(value2(18), "float prefix")
                        SSO.FloatPrefix = (value2(18))
                    End If

                    If IsNothing(value2(19)) = False Then
                        CheckVariableString(value2(19), "int prefix")
                        SSO.IntPrefix = (value2(19))
                    End If

                    If IsNothing(value2(20)) = False Then
                        CheckVariableString(value2(20), "money prefix")
                        SSO.MoneyPrefix = (value2(20))
                    End If

                    If IsNothing(value2(21)) = False Then
                        CheckVariableString(value2(21), "nchar prefix")
                        SSO.NcharPrefix = (value2(21))
                    End If

                    If IsNothing(value2(22)) = False Then
                        CheckVariableString(value2(22), "ntext prefix")
                        SSO.NTextPrefix = (value2(22))
                    End If

                    If IsNothing(value2(23)) = False Then
                        CheckVariableString(value2(23), "numeric prefix")
                        SSO.NumericPrefix = (value2(23))
                    End If

                    If IsNothing(value2(24)) = False Then
                        CheckVariableString(value2(24), "nvarchar prefix")
                        SSO.NVarcharPrefix = (value2(24))
                    End If

                    If IsNothing(value2(25)) = False Then
                        CheckVariableString(value2(25), "real prefix")
                        SSO.RealPrefix = (value2(25))
                    End If

                    If IsNothing(value2(26)) = False Then
                        CheckVariableString(value2(26), "small date time prefix")
                        SSO.SmallDateTimePrefix = (value2(26))
                    End If

                    If IsNothing(value2(27)) = False Then
                        CheckVariableString(value2(27), "small int prefix")
                        SSO.SmallIntPrefix = (value2(27))
                    End If

                    If IsNothing(value2(28)) = False Then
                        CheckVariableString(value2(28), "small money prefix")
                        SSO.SmallMoneyPrefix = (value2(28))
                    End If

                    If IsNothing(value2(29)) = False Then
                        CheckVariableString(value2(29), "text prefix")
                        SSO.TextPrefix = (value2(29))
                    End If

                    If IsNothing(value2(30)) = False Then
                        CheckVariableString(value2(30), "tiny int prefix")
                        SSO.TinyIntPrefix = (value2(30))
                    End If

                    If IsNothing(value2(31)) = False Then
                        CheckVariableString(value2(31), "unique identifier prefix")
                        SSO.UniqueIdentifierPrefix = (value2(31))
                    End If

                    If IsNothing(value2(32)) = False Then
                        CheckVariableString(value2(32), "varbinary prefix")
                        SSO.VarBinaryPrefix = (value2(32))
                    End If

                    If IsNothing(value2(33)) = False Then
                        CheckVariableString(value2(33), "varchar prefix")
                        SSO.VarcharPrefix = (value2(33))
                    End If

                    If IsNothing(value2(34)) = False Then
                        ' Part 34 is a flag between the type prefixes and the function and view
                        ' prefixes, so it must be a Boolean and not a prefix.
                        SSO.UseProcedures = CType(value2(34), Boolean)
                    End If

                    If IsNothing(value2(35)) = False Then
                        CheckVariableString(value2(35), "function")
                        SSO.FunctionPrefix = (value2(35))
                    End If

                    If IsNothing(value2(36)) = False Then
                        CheckVariableString(value2(36), "view")
                        SSO.ViewPrefix = (value2(36))
                    End If

                    If IsNothing(value2(37)) = False Then
                        ' Index 37 is the highest one read, so the text needs at least 38 parts;
                        ' with only 37, this index fails and the whole conversion fails.
                        SSO.ApplyDefaultsToNullParameters = CType(value2(37), Boolean)
                    End If
                    ' Returned only after every one of the 38 parts has been read, with prefix
                    ' parts checked and flag parts cast.
                    Return SSO

                End If


            Catch e As Exception

                ' This Catch takes every exception, including the ArgumentException from
                ' CheckVariableString, so the specific prefix message is replaced by this generic
                ' one.
                Throw New ArgumentException("Can not convert '" + value + "' to type SQLGenerateOptions Options")

            End Try
        End If

        ' Anything that is not a string is handled by the base class.
        Return MyBase.ConvertFrom(context, culture, value)

    End Function 'ConvertFrom

    ''' <summary>
    ''' Only SQLGenerateOptions to String is handled here; other pairings go to the base class.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Is the specified value of this object type?

        If destinationType Is GetType(String) AndAlso TypeOf value Is GeneratorOptions.SQLGenerateOptions Then


            ' The collapsed SQL options entry shows an empty string as its text.
            Return ""
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function 'ConvertTo
#End Region

    ''' <summary>
    ''' Throws ArgumentException unless the prefix starts with a non-digit and contains only ASCII
    ''' letters, digits and underscores; sType only labels the message.
    ''' </summary>
    Private Sub CheckVariableString(ByVal sString As String, ByVal sType As String)
        Dim checkResult As Integer

        ' make sure that the first character does not start with a numeric
        If Not (Mid$(sString, 1, 1) Like "#") Then
            checkResult = 0
        Else
            checkResult = 1
        End If

        ' return error
        If CBool(checkResult) Then Throw New ArgumentException("The prefix for " + sType + " contains invalid characters as it starts with a number")

        ' check the rest of the string
        Dim currentChar As Char
        ' Walks every character, including the first, which has already been checked for a leading
        ' digit.
        Dim oCharacters As System.CharEnumerator = sString.GetEnumerator
        While oCharacters.MoveNext
            currentChar = oCharacters.Current

            ' The nested tests let a character through only if its code is 97 to 122 (a-z), 65 to
            ' 90 (A-Z), 95 (underscore) or 48 to 57 (0-9). For example, "usp_" passes, while "sp-"
            ' fails on "-" (code 45), which is in no range. An empty string skips the loop and is
            ' accepted.
            If Asc(currentChar) <= 96 OrElse Asc(currentChar) >= 123 Then
                ' check for capital alphas
                If Asc(currentChar) <= 64 OrElse Asc(currentChar) >= 91 Then
                    ' check for underscore
                    If Asc(currentChar) <> 95 Then
                        ' Check for numerics
                        If Asc(currentChar) <= 47 OrElse Asc(currentChar) >= 58 Then
                            Throw New ArgumentException("The prefix for " + sType + " contains invalid characters")
                        End If
                    End If
                End If
            End If
        End While
    End Sub

End Class
End Namespace

Namespace Generator.OptionConverters
''' <summary>
''' Builds a CodeGenerateOptions from 16 dot-separated parts. Parts 0 to 10 are variable prefixes,
''' checked by CheckVariablePrefix; parts 11 to 13 and 15 are Boolean flags; part 14 is the link
''' prefix.
''' </summary>
Class CodeGenerateOptionsConverter : Inherits System.ComponentModel.ExpandableObjectConverter

#Region "ExpandableObjectConverter implementation"
    ''' <summary>
    ''' Declares CodeGenerateOptions a supported destination; other destinations use the base
    ''' converter's answer.
    ''' </summary>
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean

        If destinationType Is GetType(GeneratorOptions.CodeGenerateOptions) Then
            Return True
        End If

        Return MyBase.CanConvertFrom(context, destinationType)

    End Function 'CanConvertTo

    ''' <summary>
    ''' Accepts String as a source in addition to the base types.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean

        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)

    End Function 'CanConvertFrom

    ''' <summary>
    ''' The result is a new CodeGenerateOptions filled by position, or an ArgumentException naming
    ''' the text.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' Is this a string?
        If TypeOf value Is String Then
            Try

                Dim value2() As String
                ' Position map: 0 to 10 are the Boolean, Byte, Date, Double, Int16, Int32, Int64,
                ' member variable, Object, Single and String prefixes. Then come 11 use types, 12
                ' derive parameters and 13 remoting flags, 14 the link prefix, and 15 the
                ' create-converters flag.
                value2 = Split(CType(value, String), ".")

                If IsNothing(value2) = False Then

                    Dim SSO As GeneratorOptions.CodeGenerateOptions
                    SSO = New GeneratorOptions.CodeGenerateOptions

                    If IsNothing(value2(0)) = False Then
                        ' Each prefix is validated before it is stored, and the label names the
                        ' .NET type in the error text.
                        CheckVariablePrefix(value2(0), "Boolean")
                        SSO.BooleanPrefix = value2(0)
                    End If

                    If IsNothing(value2(1)) = False Then
                        CheckVariablePrefix(value2(1), "Byte")
                        SSO.BytePrefix = value2(1)
                    End If

                    If IsNothing(value2(2)) = False Then
                        CheckVariablePrefix(value2(2), "Date")
                        SSO.DatePrefix = value2(2)
                    End If

                    If IsNothing(value2(3)) = False Then
                        CheckVariablePrefix(value2(3), "Double")
                        SSO.DoublePrefix = value2(3)
                    End If

                    If IsNothing(value2(4)) = False Then
                        CheckVariablePrefix(value2(4), "Int16")
                        SSO.Int16Prefix = value2(4)
                    End If

                    If IsNothing(value2(5)) = False Then
                        CheckVariablePrefix(value2(5), "Int32")
                        SSO.Int32Prefix = value2(5)
                    End If

                    If IsNothing(value2(6)) = False Then
                        CheckVariablePrefix(value2(6), "Int64")
                        SSO.Int64Prefix = value2(6)
                    End If

                    If IsNothing(value2(7)) = False Then
                        CheckVariablePrefix(value2(7), "Member Variable")
                        SSO.MemberVariablePrefix = value2(7)
                    End If

                    If IsNothing(value2(8)) = False Then
                        CheckVariablePrefix(value2(8), "Object")
                        SSO.ObjectPrefix = value2(8)
                    End If

                    If IsNothing(value2(9)) = False Then
                        CheckVariablePrefix(value2(9), "Single")
                        SSO.SinglePrefix = value2(9)
                    End If

                    If IsNothing(value2(10)) = False Then
                        CheckVariablePrefix(value2(10), "String")
                        SSO.StringPrefix = value2(10)
                    End If

                    If IsNothing(value2(11)) = False Then
                        ' Parts 11, 12, 13 and 15 are cast straight to Boolean with no character
                        ' check.
                        SSO.UseTypes = CType(value2(11), Boolean)
                    End If

                    If IsNothing(value2(12)) = False Then
                        SSO.UseDeriveParameters = CType(value2(12), Boolean)
                    End If

                    If IsNothing(value2(13)) = False Then
                        SSO.UseRemoting = CType(value2(13), Boolean)
                    End If

                    If IsNothing(value2(14)) = False Then
                        CheckVariablePrefix(value2(14), "Link")
                        SSO.LinkPrefix = value2(14)
                    End If

                    If IsNothing(value2(15)) = False Then
                        SSO.CreateConverters = CType(value2(15), Boolean)
                    End If
                    ' Index 15 is the highest one read, so at least 16 parts are needed; extra
                    ' parts are ignored.
                    Return SSO
                End If

            Catch e As Exception

                ' Catches every exception, so the message from CheckVariablePrefix is replaced by
                ' this generic one.
                Throw New ArgumentException("Can not convert '" + value + "' to type CodeGenerateOptions Options")

            End Try
        End If

        ' Non-string values are handed to the base converter.
        Return MyBase.ConvertFrom(context, culture, value)

    End Function 'ConvertFrom

    ''' <summary>
    ''' Handles only CodeGenerateOptions to String; anything else goes to the base class.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Is the specified value of this object type?

        If destinationType Is GetType(String) AndAlso TypeOf value Is GeneratorOptions.CodeGenerateOptions Then


            ' The collapsed code options entry displays an empty string.
            Return ""
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function 'ConvertTo
#End Region


    ''' <summary>
    ''' Applies the same rules as CheckVariableString in the SQL converter (no leading digit; only
    ''' ASCII letters, digits and underscores) but words its message as a variable prefix.
    ''' </summary>
    Private Sub CheckVariablePrefix(ByVal sString As String, ByVal sType As String)
        Dim checkResult As Integer

        ' make sure that the first character does not start with a numeric
        If Not (Mid(sString, 1, 1) Like "#") Then
            checkResult = 0
        Else
            checkResult = 1
        End If

        ' return error
        If CBool(checkResult) Then Throw New ArgumentException("The variable prefix for " + sType + " contains invalid characters as it starts with a number")

        ' check the rest of the string
        Dim currentChar As Char
        Dim oCharacters As System.CharEnumerator = sString.GetEnumerator
        While oCharacters.MoveNext
            currentChar = oCharacters.Current

            ' A character is accepted only within 97 to 122, 65 to 90, 95 or 48 to 57. For
            ' example, "str" passes and "s$" fails on "$" (code 36).
            If Asc(currentChar) <= 96 OrElse Asc(currentChar) >= 123 Then
                ' check for capital alphas
                If Asc(currentChar) <= 64 OrElse Asc(currentChar) >= 91 Then
                    ' check for underscore
                    If Asc(currentChar) <> 95 Then
                        ' Check for numerics
                        If Asc(currentChar) <= 47 OrElse Asc(currentChar) >= 58 Then
                            Throw New ArgumentException("The variable prefix for " + sType + " contains invalid characters")
                        End If
                    End If
                End If
            End If
        End While
    End Sub


End Class
End Namespace
