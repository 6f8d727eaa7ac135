''' <summary>
''' Records which .NET types a value of one source type may be converted to, as fifteen Boolean
''' flags. SetCapabilities narrows the flags for a given type name, and the read-only CanBe
''' properties report the result. Repeated calls do not restore flags cleared by an earlier call,
''' except the DateTime flag in the catch-all branch. Each source type therefore needs its own fresh
''' instance.
''' </summary>
Public Class VariableCapabilities
    ''' <summary>
    ''' Every flag starts True, so an instance on which SetCapabilities was never called reports
    ''' every target type as possible.
    ''' </summary>
    Private mvarCanBeBoolean As Boolean = True
    Private mvarCanBeByte As Boolean = True
    Private mvarCanBeChar As Boolean = True
    Private mvarCanBeDateTime As Boolean = True
    Private mvarCanBeDecimal As Boolean = True
    Private mvarCanBeDouble As Boolean = True
    Private mvarCanBeInt16 As Boolean = True
    Private mvarCanBeInt32 As Boolean = True
    Private mvarCanBeInt64 As Boolean = True
    Private mvarCanBeSByte As Boolean = True
    ''' <summary>
    ''' No branch of SetCapabilities clears this flag, so CanBeString is always True.
    ''' </summary>
    Private mvarCanBeString As Boolean = True
    Private mvarCanBeSingle As Boolean = True
    Private mvarCanBeUInt16 As Boolean = True
    Private mvarCanBeUInt32 As Boolean = True
    Private mvarCanBeUInt64 As Boolean = True

    Public ReadOnly Property CanBeBoolean() As Boolean
        Get
            Return mvarCanBeBoolean
        End Get
    End Property
    Public ReadOnly Property CanBeByte() As Boolean
        Get
            Return mvarCanBeByte
        End Get
    End Property


    Public ReadOnly Property CanBeChar() As Boolean
        Get
            Return mvarCanBeChar
        End Get
    End Property


    Public ReadOnly Property CanBeDateTime() As Boolean
        Get
            Return mvarCanBeDateTime
        End Get
    End Property
    Public ReadOnly Property CanBeDecimal() As Boolean
        Get
            Return mvarCanBeDecimal
        End Get
    End Property

    Public ReadOnly Property CanBeDouble() As Boolean
        Get
            Return mvarCanBeDouble
        End Get
    End Property

    Public ReadOnly Property CanBeInt16() As Boolean
        Get
            Return mvarCanBeInt16
        End Get
    End Property

    Public ReadOnly Property CanBeInt32() As Boolean
        Get
            Return mvarCanBeInt32
        End Get
    End Property

    Public ReadOnly Property CanBeInt64() As Boolean
        Get
            Return mvarCanBeInt64
        End Get
    End Property

    Public ReadOnly Property CanBeSByte() As Boolean
        Get
            Return mvarCanBeSByte
        End Get
    End Property
    Public ReadOnly Property CanBeString() As Boolean
        Get
            Return mvarCanBeString
        End Get
    End Property
    Public ReadOnly Property CanBeSingle() As Boolean
        Get
            Return mvarCanBeSingle
        End Get
    End Property

    Public ReadOnly Property CanBeUInt16() As Boolean
        Get
            Return mvarCanBeUInt16
        End Get
    End Property

    Public ReadOnly Property CanBeUInt32() As Boolean
        Get
            Return mvarCanBeUInt32
        End Get
    End Property

    Public ReadOnly Property CanBeUInt64() As Boolean
        Get
            Return mvarCanBeUInt64
        End Get
    End Property

    ''' <summary>
    ''' Narrows the flags to the conversions System.Convert allows from the named type (a name
    ''' GenerationObject.GetVBType returns). A String may be parsed into any type.
    ''' </summary>
    Public Sub SetCapabilities(ByVal TypeName As String)

        ' Any name not listed here, including Nothing or an unrecognised spelling, falls to Case
        ' Else and leaves at most String and DateTime possible.
        Select Case TypeName
            ' With no assignments here, a String source keeps every flag as it was.
            Case "String"
            ' Integer sources lose only DateTime. Char stays possible because System.Convert
            ' converts integers to Char, though it throws OverflowException when the value is out
            ' of the Char range.
            Case "Byte", "SByte", "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64"
                mvarCanBeDateTime = False
            ' Boolean and floating-point sources also lose Char, because System.Convert throws
            ' InvalidCastException for those conversions.
            Case "Boolean", "Single", "Double", "Decimal"
                mvarCanBeChar = False
                mvarCanBeDateTime = False
            Case Else
                ' DateTime converts only to itself and String; GUID and Byte() only to String.
                mvarCanBeBoolean = False
                mvarCanBeByte = False
                mvarCanBeChar = False
                ' For example, "DateTime" sets this True while the numeric, Boolean and Char flags
                ' become False, leaving DateTime and String. "GUID" or "Byte()" leaves only
                ' String.
                mvarCanBeDateTime = (TypeName = "DateTime")
                mvarCanBeDecimal = False
                mvarCanBeDouble = False
                mvarCanBeInt16 = False
                mvarCanBeInt32 = False
                mvarCanBeInt64 = False
                mvarCanBeSByte = False
                mvarCanBeSingle = False
                mvarCanBeUInt16 = False
                mvarCanBeUInt32 = False
                mvarCanBeUInt64 = False
        End Select

    End Sub

End Class
