''' <summary>
''' Validates and decodes a 47-character registration key made of uppercase letters in eight groups
''' of five, separated by dashes. The constructor passes the key to DecryptDetails, which runs the
''' format checks first and then the decoders. Each decoder reads fixed positions and turns each
''' letter into its offset from A. The decoders fill the private fields behind the properties:
''' product code, activation code, activation date, days remaining, expiry flag and control value.
''' Any failed check throws ArgumentException, so construction fails for a key that does not pass
''' every step.
''' </summary>
Public Class Support
#Region "Properties (Public)"
    Private mActivationDate As Date
    Public Property ActivationDate() As Date
        Get
            Return mActivationDate
        End Get
        Set(ByVal Value As Date)
            mActivationDate = Value
        End Set
    End Property

    Private mActivationCode As String
    Public Property ActivationCode() As String
        Get
            Return mActivationCode
        End Get
        Set(ByVal Value As String)
            mActivationCode = Value
        End Set
    End Property

    Private mProductCode As String
    Public Property ProductCode() As String
        Get
            Return mProductCode
        End Get
        Set(ByVal Value As String)
            mProductCode = Value
        End Set
    End Property

    Private mDaysRemaining As Integer
    Public ReadOnly Property DaysRemaining() As Integer
        Get
            Return mDaysRemaining
        End Get
    End Property

    Private mExpired As Boolean = False
    Public ReadOnly Property Expired() As Boolean
        Get
            Return mExpired
        End Get
    End Property

#End Region
#Region "Properties (Private)"
    Private mEncryptedKey As String
    Public ReadOnly Property EncryptedKey() As String
        Get
            Return mEncryptedKey
        End Get
    End Property
    Private mControlValue As Long
    Public ReadOnly Property ControlValue() As Long
        Get
            Return mControlValue
        End Get
    End Property
#End Region
    Public Sub New(ByVal EncryptedKey As String, ByVal pProductCode As String)
        DecryptDetails(EncryptedKey, pProductCode)
    End Sub

    ''' <summary>
    ''' The length test must come first so every later Substring index stays inside the key. The
    ''' dash and letter checks come before the decoders so each decoded position holds a letter from
    ''' A to Z.
    ''' </summary>
    Public Function DecryptDetails(ByVal Key As String, ByVal pProductCode As String) As String
        If Key.Length <> 47 Then Throw New System.ArgumentException("Invlaid registration key supplied")

        'Check for the minus signs
        CheckRegExSigns(Key)
        'Check the characters are valid
        CheckRegExCharacters(Key)
        'Decode the product type
        CheckRegExProducts(Key, pProductCode)
        'Decode the activation period
        CheckracticationPeriod(Key)
        'Check the validity period
        CheckValidityPeriod(Key)
        'Calculate the control value
        CalculateControlValue(Key)

    End Function
    ''' <summary>
    ''' Removes the seven dashes and sums the offsets of the 40 remaining letters, so "ABC" would
    ''' add 0+1+2 = 3 and a valid key gives a value from 0 to 1000.
    ''' </summary>
    Private Function CalculateControlValue(ByVal sCleanKey As String) As Long
        Dim cCleanKey As String = sCleanKey.Replace("-", "")
        Dim sResult As Long = 0
        For cValue As Integer = 0 To cCleanKey.Length - 1
            sResult += Asc(cCleanKey.Substring(cValue, 1)) - 65
        Next
        mControlValue = sResult
    End Function
    ''' <summary>
    ''' Reads positions 40, 42 and 43 (41 is a dash) and joins each offset as decimal text, so "BCD"
    ''' gives "123", while a letter past J such as K adds the two digits "10". An empty expected
    ''' code skips the comparison.
    ''' </summary>
    Private Sub CheckRegExProducts(ByVal pKey As String, ByVal pProductCode As String)
        Dim c As Integer
        Dim maskApplied As String
        Dim strMask As String
        strMask = pKey.Substring(40, 1)
        strMask = strMask & pKey.Substring(42, 1)
        strMask = strMask & pKey.Substring(43, 1)
        Dim sProduct As String
        For c = 0 To 2
            maskApplied = Asc(strMask.Substring(c, 1)) - 65
            sProduct += maskApplied
        Next
        If sProduct <> pProductCode AndAlso pProductCode > "" Then
            Throw New System.ArgumentException("Invalid registration code supplied")
        End If
        mProductCode = sProduct
    End Sub
    ''' <summary>
    ''' Keeps the raw letters at 26-28 and 30-34, skipping the dash at 29, as the eight-character
    ''' activation code.
    ''' </summary>
    Private Sub CheckracticationPeriod(ByVal pKey As String)
        Dim c As Integer
        Dim maskApplied As String
        Dim strMask As String
        strMask = pKey.Substring(26, 3)
        strMask = strMask & pKey.Substring(30, 5)
        Dim sActivation As String
        For c = 0 To 7
            maskApplied = Asc(strMask.Substring(c, 1)) - 65
            sActivation += maskApplied
        Next
        mActivationCode = strMask
    End Sub
    ''' <summary>
    ''' Each field is built by joining the digit text of each letter's offset, for a day allowance
    ''' at 0-1 and a date with day at 6-7, month at 9-10 and year at 13-16.
    ''' </summary>
    Private Sub CheckValidityPeriod(ByVal pKey As String)
        Dim sInstallDate As String
        Dim sTempDate As String
        Dim iMonths As Integer = 30
        Dim dtActivationDate As Date
        Dim sDay As String
        Dim sMonth As String
        Dim sYear As String
        'Get the number of months 
        sTempDate = Asc(pKey.Substring(0, 1)) - 65
        sInstallDate = sTempDate
        sTempDate = Asc(pKey.Substring(1, 1)) - 65
        sInstallDate = sInstallDate & sTempDate
        ' Letters D and A give "3" & "0", so iMonths becomes 30, which is compared with elapsed
        ' days below.
        iMonths = CInt(Val(sInstallDate))
        'Installation date
        sTempDate = Asc(pKey.Substring(6, 1)) - 65
        sDay = sTempDate
        sTempDate = Asc(pKey.Substring(7, 1)) - 65
        sDay = sDay & sTempDate
        sTempDate = Asc(pKey.Substring(9, 1)) - 65
        sMonth = sTempDate
        sTempDate = Asc(pKey.Substring(10, 1)) - 65
        sMonth = sMonth & sTempDate
        sTempDate = Asc(pKey.Substring(13, 1)) - 65
        sYear = sTempDate
        sTempDate = Asc(pKey.Substring(14, 1)) - 65
        sYear = sYear & sTempDate
        sTempDate = Asc(pKey.Substring(15, 1)) - 65
        sYear = sYear & sTempDate
        sTempDate = Asc(pKey.Substring(16, 1)) - 65
        sYear = sYear & sTempDate
        ' Year letters CAAG give 2006; an impossible month or day makes the Date constructor
        ' throw.
        dtActivationDate = New Date(CType(sYear, Integer), CType(sMonth, Integer), CType(sDay, Integer))
        Select Case dtActivationDate
            ' This date marks a key with no time limit, which is never expired and reports -1 days
            ' remaining.
            Case #1/1/1996#
                mExpired = False
                mDaysRemaining = -1
            Case Else
                ' With a 30-day allowance and activation 12 days ago, DaysRemaining becomes 18; at
                ' 30 or more days the key throws.
                If DateDiff(DateInterval.Day, dtActivationDate, Now) >= iMonths Then
                    mExpired = True
                    mDaysRemaining = 0
                    Throw New System.ArgumentException("Product evaluation period has expired")
                Else
                    mDaysRemaining = CInt(iMonths - DateDiff(DateInterval.Day, dtActivationDate, Now))
                    mExpired = False
                End If
        End Select
        mActivationDate = dtActivationDate

    End Sub
    ''' <summary>
    ''' Requires a dash at 5, 11, 17, 23, 29, 35 and 41.
    ''' </summary>
    Private Sub CheckRegExSigns(ByVal pKey As String)
        Dim c As Integer
        For c = 5 To 41 Step 6
            If pKey.Substring(c, 1) <> "-" Then
                Throw New System.ArgumentException("Invalid registration key supplied")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Dashes pass anywhere here because CheckRegExSigns has already fixed their places; every
    ''' other character must be A-Z.
    ''' </summary>
    Private Sub CheckRegExCharacters(ByVal pKey As String)
        Dim i As Integer
        For i = 0 To pKey.Length - 1
            If pKey.Substring(i, 1) <> "-" Then
                If Asc(pKey.Substring(i, 1)) < 65 OrElse Asc(pKey.Substring(i, 1)) > 90 Then
                    Throw New System.ArgumentException("Invalid registration key supplied" & vbCrLf & pKey)
                End If
            End If
        Next
    End Sub
End Class
