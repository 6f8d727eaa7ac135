''' <summary>
''' Holds four strings for a web service reference: the WSDL, reference code, reference map and
''' disco text. The four-argument constructor sets all of them at once, and Clone rebuilds an
''' instance through it with the same values.
''' </summary>
Public Class WebServiceReference

  ''' <summary>
  ''' Each field starts out as an empty string, so an instance from the parameterless constructor
  ''' returns "" rather than Nothing from every property until it is set.
  ''' </summary>
  Dim m_wsdl As String = ""
  Dim m_referenceCode As String = ""
  Dim m_referenceMap As String = ""
  Dim m_disco As String = ""

  Public Sub New()

  End Sub

  Public Sub New(ByVal WSDL As String, ByVal ReferenceCode As String, ByVal ReferenceMap As String, ByVal Disco As String)
    m_wsdl = WSDL
    m_referenceCode = ReferenceCode
    m_referenceMap = ReferenceMap
    m_disco = Disco
  End Sub

  Public Property WSDL() As String

    Get

      Return m_wsdl

    End Get

    Set(ByVal Value As String)

      m_wsdl = Value

    End Set

  End Property

  Public Property ReferenceCode() As String

    Get

      Return m_referenceCode

    End Get

    Set(ByVal Value As String)

      m_referenceCode = Value

    End Set

  End Property

  Public Property ReferenceMap() As String

    Get

      Return m_referenceMap

    End Get

    Set(ByVal Value As String)

      m_referenceMap = Value

    End Set

  End Property

  Public Property Disco() As String

    Get

      Return m_disco

    End Get

    Set(ByVal Value As String)

      m_disco = Value

    End Set

  End Property

  Public Function Clone() As WebServiceReference

    Dim Result As New WebServiceReference(m_wsdl, m_referenceCode, m_referenceMap, m_disco)

    Return Result

  End Function

End Class
