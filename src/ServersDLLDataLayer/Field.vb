' Holds the metadata of one table column (names, SQL type, size, key flags, description and
' user-entered bounds) and exposes it as properties decorated for a property grid. Each
' constructor stores its arguments and then derives a type-based default null value, so mType has
' to be set before GetDefaultNullValue runs. The MinLength, MaxLength and DefaultNullValue setters
' pass the new text to ValidateLength or ValidateType. Those methods check it against mType, may
' rewrite it through their ByRef parameter, and throw InvalidCastException on bad input. GetXML
' writes the field as a <field> element, XMLType reduces the SQL type to "string" or "int", and
' Clone rebuilds a copy through the widest constructor and the validating setters.
Imports System.ComponentModel

Public Class Field

	Private mName As String = ""
	Private mSQLName As String = ""
	''' <summary>
	''' SQL type name. XMLType, GetDefaultNullValue, ValidateType and ValidateLength all branch on
	''' it. A name matching none of their cases gets Nothing from the first two and passes the last
	''' two unchecked.
	''' </summary>
	Private mType As String = ""
	Private mUserType As String = ""
	''' <summary>
	''' Length, precision and scale are set only by the constructors and are read-only afterwards.
	''' They are separate from MinLength and MaxLength, which hold user-entered bounds as text.
	''' </summary>
	Private mLength As Long = 0
	Private mPrecision As Long = 0
	Private mScale As Long = 0
	''' <summary>
	''' Column default as given to the constructor. It is written to &lt;default&gt; unchanged and
	''' plays no part in DefaultNullValue.
	''' </summary>
	Private mDefault As String = ""
    Private mDescription As String = ""
    ''' <summary>
    ''' These start as Nothing rather than "", so an unset bound writes an empty &lt;minLen&gt; or
    ''' &lt;maxLen&gt; element. Once set through the property, they hold whatever text
    ''' ValidateLength left.
    ''' </summary>
    Private mMinLength As String = Nothing
	Private mMaxLength As String = Nothing
	''' <summary>
	''' The four flags come only from the constructor arguments and have no setters.
	''' </summary>
	Private mIsNullable As Boolean
	Private mIsPK As Boolean
	Private mIsIdentity As Boolean
	Private mIsKey As Boolean
	''' <summary>
	''' Table and input-only state are set only through their properties, never by a constructor,
	''' and Clone copies both.
	''' </summary>
	Private mTable As String = ""
	Private mIsInputOnly As Boolean = False
	''' <summary>
	''' Filled by GetDefaultNullValue at construction. Later values arrive through DefaultNullValue,
	''' already normalized by ValidateType.
	''' </summary>
	Private mDefaultNullValue As String = ""

    ''' <summary>
    ''' Shortest overload: description and user type keep their empty initial values.
    ''' </summary>
    Public Sub New(ByVal pName As String, ByVal pType As String, ByVal pLength As Long, ByVal pPrecision As Long, ByVal pScale As Long, ByVal pDefault As String, ByVal pIsNullable As Boolean, ByVal pIsPK As Boolean, ByVal pIsIdentity As Boolean, ByVal pIsKey As Boolean, ByVal pSQLName As String)
        mName = pName
        mSQLName = pSQLName
        mType = pType
        mLength = pLength
        mPrecision = pPrecision
        mScale = pScale
        mDefault = pDefault
        mIsNullable = pIsNullable
        mIsPK = pIsPK
        mIsIdentity = pIsIdentity
        mIsKey = pIsKey
        ' This must come after the mType assignment, because GetDefaultNullValue branches on
        ' mType; an unlisted type leaves this field Nothing.
        mDefaultNullValue = GetDefaultNullValue()
    End Sub

    ''' <summary>
    ''' Adds the description; the user type stays empty.
    ''' </summary>
    Public Sub New(ByVal pName As String, ByVal pType As String, ByVal pLength As Long, ByVal pPrecision As Long, ByVal pScale As Long, ByVal pDefault As String, ByVal pIsNullable As Boolean, ByVal pIsPK As Boolean, ByVal pIsIdentity As Boolean, ByVal pIsKey As Boolean, ByVal pDescription As String, ByVal pSQLName As String)
        mName = pName
        mSQLName = pSQLName
        mType = pType
        mLength = pLength
        mPrecision = pPrecision
        mScale = pScale
        mDefault = pDefault
        mIsNullable = pIsNullable
        mIsPK = pIsPK
        mIsIdentity = pIsIdentity
        mIsKey = pIsKey
        mDescription = pDescription
        mDefaultNullValue = GetDefaultNullValue()
    End Sub

    ''' <summary>
    ''' Widest overload and the one Clone uses. Its user type parameter is named UserType, without
    ''' the p prefix the others carry.
    ''' </summary>
    Public Sub New(ByVal pName As String, ByVal pType As String, ByVal pLength As Long, ByVal pPrecision As Long, ByVal pScale As Long, ByVal pDefault As String, ByVal pIsNullable As Boolean, ByVal pIsPK As Boolean, ByVal pIsIdentity As Boolean, ByVal pIsKey As Boolean, ByVal pDescription As String, ByVal UserType As String, ByVal pSQLName As String)
        mName = pName
        mSQLName = pSQLName
        mType = pType
        mLength = pLength
        mPrecision = pPrecision
        mScale = pScale
        mDefault = pDefault
        mIsNullable = pIsNullable
        mIsPK = pIsPK
        mIsIdentity = pIsIdentity
        mIsKey = pIsKey
        mDescription = pDescription
        mUserType = UserType
        mDefaultNullValue = GetDefaultNullValue()
    End Sub

#Region " Properties "

    ''' <summary>
    ''' ReadOnlyAttribute(True) makes a property grid show this as read-only and
    ''' BrowsableAttribute(False) hides it there, yet code can still assign through the setter.
    ''' SQLName below is declared the same way.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The description of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(False)> _
    Public Property Description() As String

        Get
            Return mDescription
        End Get

        Set(ByVal Value As String)
            mDescription = Value
        End Set

    End Property

    ''' <summary>
    ''' Name is fixed by the constructor; there is no setter.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The name of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property Name() As String

        Get
            Return mName
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The sql name of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(False)> _
    Public Property SQLName() As String

        Get
            Return mSQLName
        End Get

        Set(ByVal Value As String)
            mSQLName = Value
        End Set

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The type of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property Type() As String

        Get
            Return mType
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The user type of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property UserType() As String

        Get
            Return mUserType
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The maximum length of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property Length() As Long

        Get
            Return mLength
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The precision of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property Precision() As Long

        Get
            Return mPrecision
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The scale of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property Scale() As Long

        Get
            Return mScale
        End Get

    End Property

    ''' <summary>
    ''' DefaultValue returns the constructor's column default, not DefaultNullValue.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("The default value of the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property DefaultValue() As String

        Get
            Return mDefault
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies whether the selected item can have NULL as a value"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
       Public ReadOnly Property IsNullable() As Boolean

        Get
            Return mIsNullable
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies whether the selected item is a primary key"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property IsPrimaryKey() As Boolean

        Get
            Return mIsPK
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies whether the selected item is an identity field"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property IsIdentity() As Boolean

        Get
            Return mIsIdentity
        End Get

    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies whether the selected item is a foreign key"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(True)> _
    Public ReadOnly Property IsKey() As Boolean

        Get
            Return mIsKey
        End Get
    End Property

    ''' <summary>
    ''' Not set by any constructor: it starts False and changes only through this setter.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies whether the selected item is a foreign key"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(True), _
    BrowsableAttribute(False)> _
    Public Property IsInputOnly() As Boolean

        Get
            Return mIsInputOnly
        End Get

        Set(ByVal Value As Boolean)
            mIsInputOnly = Value
        End Set

    End Property

    ''' <summary>
    ''' Table is the only property with ReadOnlyAttribute(False) that is hidden from the grid, and
    ''' GetXML does not write it.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies table that owns the selected item"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(False), _
    BrowsableAttribute(False)> _
    Public Property Table() As String

        Get
            Return mTable
        End Get

        Set(ByVal Value As String)
            mTable = Value
        End Set

    End Property

    ''' <summary>
    ''' Holds a minimum value or length as text. What it means depends on mType: ValidateLength
    ''' converts numeric types and only range-checks text and binary types.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
      DescriptionAttribute("Sepcifies the minimum value or length for the selected field"), _
      DefaultValueAttribute(""), BindableAttribute(False), _
      DesignOnlyAttribute(False), ReadOnlyAttribute(False), _
      BrowsableAttribute(True)> _
      Public Property MinLength() As String

        Get
            Return mMinLength
        End Get

        Set(ByVal Value As String)
            ' Value goes ByRef into an Object parameter, so any rewrite by ValidateLength is
            ' copied back before storing. For example, 0042 on an int field is stored as 42. An
            ' exception leaves mMinLength unchanged.
            ValidateLength(Value)
            mMinLength = Value

        End Set


    End Property

    <CategoryAttribute("Field Properties"), _
    DescriptionAttribute("Sepcifies the maximum value or length for the selected field"), _
    DefaultValueAttribute(""), BindableAttribute(False), _
    DesignOnlyAttribute(False), ReadOnlyAttribute(False), _
    BrowsableAttribute(True)> _
    Public Property MaxLength() As String

        Get
            Return mMaxLength
        End Get

        Set(ByVal Value As String)
            ' Same path as MinLength: a blank value on a numeric field comes back as 0 and is
            ' stored that way.
            ValidateLength(Value)
            mMaxLength = Value

        End Set


    End Property
    ''' <summary>
    ''' Starts from GetDefaultNullValue and is shown and editable in the grid, unlike most
    ''' properties here.
    ''' </summary>
    <CategoryAttribute("Field Properties"), _
       DescriptionAttribute("The default null value selected item"), _
       DefaultValueAttribute(""), BindableAttribute(False), _
       DesignOnlyAttribute(False), ReadOnlyAttribute(False), _
       BrowsableAttribute(True)> _
    Public Property DefaultNullValue() As String

        Get
            Return mDefaultNullValue
        End Get

        Set(ByVal Value As String)
            ' ValidateType gets Value ByRef and may rewrite it. On a varchar field, abc becomes
            ' "abc" with quotes; on a bit field, True becomes true. It throws before the
            ' assignment when the text does not fit mType.
            ValidateType(Value)
            mDefaultNullValue = Value
        End Set

    End Property
#End Region

   
    <CategoryAttribute("Field Properties"), _
       DescriptionAttribute("Sepcifies xml type of the field"), _
       DefaultValueAttribute(""), BindableAttribute(False), _
       DesignOnlyAttribute(False), ReadOnlyAttribute(False), _
       BrowsableAttribute(False)> _
    Public ReadOnly Property XMLType() As String
        Get
            ' Only "string" or "int" come out. Every numeric type, including decimal, float, money
            ' and bit, becomes "int"; dates, GUIDs and binary types become "string". A type with
            ' no case falls out of the Select, so the getter returns Nothing.
            Select Case mType
                Case "varchar"
                    Return "string"
                Case "nvarchar"
                    Return "string"
                Case "text"
                    Return "string"
                Case "ntext"
                    Return "string"

                Case "char"
                    Return "string"
                Case "nchar"
                    Return "string"

                Case "tinyint"
                    Return "int"
                Case "smallint"
                    Return "int"
                Case "int"
                    Return "int"
                Case "bigint"
                    Return "int"

                Case "decimal"
                    Return "int"
                Case "float"
                    Return "int"
                Case "money"
                    Return "int"
                Case "real"
                    Return "int"
                Case "numeric"
                    Return "int"
                Case "smallmoney"
                    Return "int"

                Case "bit"
                    Return "int"

                Case "datetime"
                    Return "string"
                Case "smalldatetime"
                    Return "string"


                Case "uniqueidentifier"
                    Return "string"

                Case "binary"
                    Return "string"
                Case "varbinary"
                    Return "string"
                Case "image"
                    Return "string"


            End Select

        End Get
    End Property

    ''' <summary>
    ''' Builds one &lt;field&gt; element with tab indentation and CRLF line ends, ready to be placed
    ''' inside a larger document. Description and Table are not written.
    ''' </summary>
    Public Function GetXML() As String

        Dim lXML As String = vbTab & "<field>" & vbCrLf

        ' Name, sqlName and userType pass through SecurityElement.Escape, which turns &, <, >,
        ' quotes and apostrophes into entities. Every other value is concatenated as it stands.
        lXML &= vbTab & vbTab & "<name>" & System.Security.SecurityElement.Escape(mName) & "</name>" & vbCrLf
        lXML &= vbTab & vbTab & "<sqlName>" & System.Security.SecurityElement.Escape(mSQLName) & "</sqlName>" & vbCrLf
        lXML &= vbTab & vbTab & "<type>" & mType & "</type>" & vbCrLf
        lXML &= vbTab & vbTab & "<userType>" & System.Security.SecurityElement.Escape(mUserType) & "</userType>" & vbCrLf
        lXML &= vbTab & vbTab & "<length>" & mLength & "</length>" & vbCrLf
        lXML &= vbTab & vbTab & "<precision>" & mPrecision & "</precision>" & vbCrLf
        lXML &= vbTab & vbTab & "<scale>" & mScale & "</scale>" & vbCrLf
        lXML &= vbTab & vbTab & "<default>" & mDefault & "</default>" & vbCrLf
        ' Booleans go through VB string conversion, so these elements read True or False.
        lXML &= vbTab & vbTab & "<isPrimaryKey>" & mIsPK & "</isPrimaryKey>" & vbCrLf
        lXML &= vbTab & vbTab & "<isIdentity>" & mIsIdentity & "</isIdentity>" & vbCrLf
        lXML &= vbTab & vbTab & "<isKey>" & mIsKey & "</isKey>" & vbCrLf
        lXML &= vbTab & vbTab & "<isNullable>" & mIsNullable & "</isNullable>" & vbCrLf

        ' An unset bound is Nothing and concatenates as empty text, giving <maxLen></maxLen>.
        lXML &= vbTab & vbTab & "<maxLen>" & mMaxLength & "</maxLen>" & vbCrLf
        lXML &= vbTab & vbTab & "<minLen>" & mMinLength & "</minLen>" & vbCrLf

        lXML &= vbTab & vbTab & "<isInputOnly>" & mIsInputOnly & "</isInputOnly>" & vbCrLf
        ' Text, date and GUID defaults carry their surrounding double quotes into this element.
        lXML &= vbTab & vbTab & "<defaultNullValue>" & mDefaultNullValue & "</defaultNullValue>" & vbCrLf

        lXML &= vbTab & "</field>" & vbCrLf

        Return lXML

    End Function

    ''' <summary>
    ''' The constructor recomputes mDefaultNullValue from mType. The lines after it then overwrite
    ''' that value and copy the settable values through their properties.
    ''' </summary>
    Public Function Clone() As Field

        Dim lField As Field
        lField = New Field(mName, mType, mLength, mPrecision, mScale, mDefault, mIsNullable, mIsPK, mIsIdentity, mIsKey, mDescription, mUserType, mSQLName)
        lField.Table = mTable
        lField.IsInputOnly = mIsInputOnly
        ' Goes through ValidateType again; an already quoted text or GUID value passes through
        ' unchanged.
        lField.DefaultNullValue = mDefaultNullValue
        ' The bounds pass through ValidateLength again. On an int field, an unset MinLength of
        ' Nothing therefore becomes 0 in the copy, and a stored value that fails validation throws
        ' here.
        lField.MinLength = mMinLength
        lField.MaxLength = mMaxLength

        Return lField

    End Function

    ''' <summary>
    ''' Checks a proposed default null value against mType and may replace it through the ByRef
    ''' parameter. Numeric types turn blank input into 0 and only test the conversion, keeping the
    ''' original text. Text, date and GUID values end up wrapped in double quotes. Each failure
    ''' surfaces as InvalidCastException naming the value, and a type with no case passes through
    ''' untouched.
    ''' </summary>
    Private Sub ValidateType(ByRef pDefaultNullValue As Object)

        Select Case mType
            Case "smallint"
                Try
                    ' Blank becomes the Integer 0, which the caller's String variable receives
                    ' back as 0.
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        pDefaultNullValue = 0
                    End If
                    ' The result is discarded; this only tests that the text fits Int16. 70000
                    ' raises OverflowException, which is caught and rethrown as
                    ' InvalidCastException.
                    Convert.ToInt16(pDefaultNullValue)
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a number")
                End Try
            Case "int"
                Try
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        pDefaultNullValue = 0
                    End If
                    ' Int32 test: 3000000000 overflows and is reported as not a valid number.
                    Convert.ToInt32(pDefaultNullValue)
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a number")
                End Try
            Case "smallmoney"
                Try
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        pDefaultNullValue = 0
                    End If
                    ' Single conversion accepts fractions such as 1.5, parsed in the current
                    ' culture.
                    Convert.ToSingle(pDefaultNullValue)
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a number")
                End Try
            Case "decimal", "float", "money", "real", "numeric"
                Try
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        pDefaultNullValue = 0
                    End If
                    ' Double conversion accepts forms such as 1e3 or 1.5 for all five of these
                    ' types.
                    Convert.ToDouble(pDefaultNullValue)
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a number")
                End Try
            Case "bigint"
                Try
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        pDefaultNullValue = 0
                    End If
                    Convert.ToInt64(pDefaultNullValue)
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a number")
                End Try


            Case "tinyint"
                Try
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        pDefaultNullValue = 0
                    End If
                    ' Byte range is 0 to 255, so -1 or 256 fails with the byte message.
                    Convert.ToByte(pDefaultNullValue)
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a byte")
                End Try
            Case "bit"
                Try
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" Then
                        ' For bit, blank stays blank, unlike the numeric cases, which substitute
                        ' 0.
                        Exit Select
                    End If
                    ' Convert.ToBoolean accepts only True or False text in any letter case, and
                    ' the result is stored lower-cased, so TRUE becomes true; 1 or 0 fail.
                    pDefaultNullValue = Convert.ToBoolean(pDefaultNullValue).ToString.ToLower
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a boolean")
                End Try
            Case "binary", "varbinary", "image"
                Try
                    ' Binary types accept only Nothing, blank, the word Nothing or the word null
                    ' after trimming, and keep the text unchanged. Anything else throws.
                    If Not pDefaultNullValue Is Nothing Then
                        If CType(pDefaultNullValue, String).Trim = "" Then Exit Select
                        If CType(pDefaultNullValue, String).Trim = "Nothing" Then Exit Select
                        If CType(pDefaultNullValue, String).Trim <> "null" Then

                            Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a byte array")

                        End If
                    End If
                    Exit Select
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a byte array")
                End Try

            Case "char", "nchar", "ntext", "nvarchar", "varchar", "text"
                If pDefaultNullValue Is Nothing Then
                    pDefaultNullValue = ""
                End If
                ' Quotes are added only where missing: abc becomes "abc", text starting with a
                ' quote gets only a closing one, and an already quoted value is kept.
                If Not pDefaultNullValue.ToString.StartsWith("""") Then
                    pDefaultNullValue = """"c + pDefaultNullValue
                End If
                ' The length test covers a lone quote. Nothing becomes "", the step above turns it
                ' into a single quote character, which ends with a quote but has length 1, so a
                ' second quote is appended.
                If pDefaultNullValue.ToString.Length < 2 OrElse Not pDefaultNullValue.ToString.EndsWith("""") Then
                    pDefaultNullValue = pDefaultNullValue + """"c
                End If
            Case "datetime", "smalldatetime"
                Try
                    ' Empty input takes the date text unquoted, and Exit Select skips the quoting
                    ' below, whereas GetDefaultNullValue returns the same date in quotes.
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue = "" Then
                        pDefaultNullValue = "01/01/0001 00:00:00"
                        Exit Select
                    End If

                    ' This assignment only checks that the text, quotes aside, parses as a date in
                    ' the current culture. The original text is what gets kept and then quoted.
                    Dim lDate As DateTime = pDefaultNullValue.ToString.Replace("""", "")

                    ' Reached only after the parse succeeded; quoting then follows the same rules
                    ' as the text types.
                    If Not pDefaultNullValue.ToString.StartsWith("""") Then
                        pDefaultNullValue = """"c + pDefaultNullValue
                    End If
                    If pDefaultNullValue.ToString.Length < 2 OrElse Not pDefaultNullValue.ToString.EndsWith("""") Then
                        pDefaultNullValue = pDefaultNullValue + """"c
                    End If
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a date")
                End Try
            Case "uniqueidentifier"
                Try
                    ' Nothing, empty text or a pair of quotes all become a pair of quotes.
                    ' Anything else must parse as a Guid once its quotes are stripped; lGuid
                    ' exists only so the constructor throws on bad text.
                    If pDefaultNullValue Is Nothing OrElse pDefaultNullValue.ToString = "" OrElse pDefaultNullValue.ToString = """""" Then
                        pDefaultNullValue = """"""
                    Else
                        Dim lGuid As New Guid(pDefaultNullValue.ToString.Replace("""", ""))
                    End If

                    ' There is no length test here. A lone quote cannot reach this point, because
                    ' stripping it leaves empty text, which fails the Guid parse.
                    If Not pDefaultNullValue.ToString.StartsWith("""") Then
                        pDefaultNullValue = """"c + pDefaultNullValue
                    End If
                    If Not pDefaultNullValue.ToString.EndsWith("""") Then
                        pDefaultNullValue = pDefaultNullValue + """"c
                    End If
                Catch lException As Exception
                    Throw New InvalidCastException(pDefaultNullValue.ToString & " is not a valid value for a guid")
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Gives the starting default null value for mType: 0 for numbers, false for bit, Nothing for
    ''' binary types, and quoted empty text for strings and GUIDs. The numeric, bit, binary, text
    ''' and GUID values pass ValidateType unchanged. A type with no case leaves the function without
    ''' a Return, so it yields Nothing.
    ''' </summary>
    Public Function GetDefaultNullValue() As String

        Select Case mType
            Case "tinyint", "smallint", "int", "bigint", "decimal", "float", "smallmoney", "money", "real", "numeric"
                Return "0"
            Case "bit"
                Return "false"
            Case "binary", "varbinary", "image"
                Return "Nothing"
            Case "char", "nchar", "ntext", "nvarchar", "varchar", "text"
                Return """"""
            Case "datetime", "smalldatetime"
                Return """01/01/0001 00:00:00"""
            Case "uniqueidentifier"
                Return """"""
        End Select

    End Function

    ''' <summary>
    ''' Checks a MinLength or MaxLength value against mType and may rewrite it through the ByRef
    ''' parameter. Numeric types are converted and stored back as the converted number's text. Text
    ''' and binary types are only range-checked with Val, and dates are reparsed and requoted. Every
    ''' failure becomes InvalidCastException with the message Invalid value.
    ''' </summary>
    Private Sub ValidateLength(ByRef pLength As Object)

        ' A type with no case, such as uniqueidentifier, skips all checks and the value is stored
        ' as given.
        Select Case mType
            Case "smallint"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    ' Stores the normalized text: 0042 becomes 42, while 3.5 fails because
                    ' converting a string to Int16 requires a whole number.
                    pLength = Convert.ToInt16(pLength).ToString
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "int"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    pLength = Convert.ToInt32(pLength).ToString
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "smallmoney"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    ' The stored text is Single's ToString form of the parsed number, which may
                    ' not match what was typed.
                    pLength = Convert.ToSingle(pLength).ToString
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "decimal", "float", "money", "real", "numeric"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    ' 1e3 is stored as 1000, since Double's ToString replaces the typed form.
                    pLength = Convert.ToDouble(pLength).ToString
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "bigint"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    pLength = Convert.ToInt64(pLength).ToString
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try


            Case "tinyint"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    pLength = Convert.ToByte(pLength).ToString
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "bit"

                ' Exit Sub leaves any text unchanged for bit fields, including blank or
                ' non-numeric text.
                Exit Sub

            Case "binary", "varbinary"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    ' Val reads only the leading number and returns 0 when there is none, so abc
                    ' passes as 0 and 12abc as 12. The text itself is not rewritten except that
                    ' blank becomes 0. 9000 fails the 8000 limit.
                    If Val(pLength) < 0 Then Throw New InvalidCastException("Invalid value")
                    If Val(pLength) > 8000 Then Throw New InvalidCastException("Invalid value")
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "image", "text"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    ' Same Val-based check as the binary case, with a higher upper bound; a
                    ' negative value such as -5 fails.
                    If Val(pLength) < 0 Then Throw New InvalidCastException("Invalid value")
                    If Val(pLength) > &H7FFFFFFF Then Throw New InvalidCastException("Invalid value")
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try

            Case "char", "varchar"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    ' char and varchar allow 0 to 8000, while nchar and nvarchar below allow up to
                    ' 4000. In both cases the text keeps its original form.
                    If Val(pLength) < 0 OrElse Val(pLength) > 8000 Then Throw New InvalidCastException("Invalid value")
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "nchar", "nvarchar"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    If Val(pLength) < 0 OrElse Val(pLength) > 4000 Then Throw New InvalidCastException("Invalid value")
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
            Case "ntext"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        pLength = 0
                    End If
                    If Val(pLength) < 0 OrElse Val(pLength) > &H3FFFFFFF Then Throw New InvalidCastException("Invalid value")
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try

            Case "datetime", "smalldatetime"
                Try
                    If pLength Is Nothing OrElse pLength.ToString.Trim = "" Then
                        ' Blank stays blank here; unlike ValidateType, no default date is filled
                        ' in.
                        Exit Select
                    End If
                    ' Quotes are stripped before Convert.ToDateTime. The parsed date is then
                    ' rewritten with DateTime.ToString in the current culture and requoted, so the
                    ' stored text may differ in format from the input.
                    pLength = """" + Convert.ToDateTime(pLength.ToString.Replace("""", "")).ToString + """"
                Catch lException As Exception
                    Throw New InvalidCastException("Invalid value")
                End Try
        End Select

    End Sub

End Class
