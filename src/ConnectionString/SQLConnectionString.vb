' Builds SQL Server OLEDB connection strings and round-trips them through an encrypted XML
' fragment. Values come either from the constructor arguments, which the base class splits into
' server and port, or from FromXML, which the base XmlNode constructor calls. ToXML writes the
' same element names that FromXML reads, and each value passes through Security.SecurityClass in
' both directions. The ConnectionString property then assembles provider, server, catalog and
' credentials according to the connection type.
Imports System.Xml
Imports System.Text

Public Class SQLConnectionString
    Inherits ConnectionString


    Public Sub New(ByVal pServer As String, ByVal pDataBase As String, ByVal pConnectionType As ConnectionType, Optional ByVal pUserName As String = Nothing, Optional ByVal pPassword As String = Nothing)
        MyBase.New(pServer, pDataBase, pConnectionType, pUserName, pPassword)
    End Sub

    ''' <summary>
    ''' The base constructor calls FromXML, so this overload fills every field by decrypting the
    ''' child elements of oNode. It throws InvalidCastException when a required element is absent.
    ''' </summary>
    Public Sub New(ByVal oNode As XmlNode)
        MyBase.new(oNode)
    End Sub

#Region "ConnectionString NameSpace Members"

    Public Overrides ReadOnly Property ConnectionString() As String
        Get
            Dim sRet As String
            Dim sServer As String
            sRet = "Provider=SQLOLEDB.1"
            sServer = _serverName
            ' A port of "0" is what the base constructor stores when pServer had no comma, so it
            ' means no port. For example, "db01,1433" is rebuilt as db01,1433, while "db01" stays
            ' db01.
            If _portNumber <> "0" Then
                sServer = sServer + "," + _portNumber
            End If
            ' Supplied and AlwaysAsk both embed the stored user and password, and Trusted uses
            ' SSPI without them. NotSet matches no case and leaves only the provider.
            Select Case _connectionType
                Case ConnectionType.Supplied, ConnectionType.AlwaysAsk
                    sRet &= ";Data Source=" & sServer
                    sRet &= ";Initial Catalog=" & _databaseName
                    sRet &= ";User ID=" & _userName & ";Password=" & _password
                Case ConnectionType.Trusted
                    sRet = sRet & ";Integrated Security=SSPI"
                    sRet = sRet & ";Initial Catalog=" & _databaseName
                    sRet = sRet & ";Data Source=" & sServer
            End Select

            Return sRet
        End Get
    End Property

    Public Overrides ReadOnly Property Database() As String
        Get
            Return _databaseName
        End Get
    End Property

    Public Overrides ReadOnly Property Server() As String
        Get
            Return _serverName
        End Get
    End Property

    Public Overrides ReadOnly Property ServerPort() As String
        Get
            Return _portNumber
        End Get
    End Property

    Public Overrides Sub FromXML(ByVal oNode As System.Xml.XmlNode)
        ' Database, server, port, user name and password must all exist as direct children of
        ' oNode, so pass the connectionString element that ToXML writes. Only connectiontype is
        ' optional.
        If oNode.SelectSingleNode("connectiondatabase") IsNot Nothing AndAlso oNode.SelectSingleNode("connectionserver") IsNot Nothing AndAlso oNode.SelectSingleNode("connectionport") IsNot Nothing AndAlso oNode.SelectSingleNode("connectionusername") IsNot Nothing AndAlso oNode.SelectSingleNode("connectionpassword") IsNot Nothing Then
            Dim oSecurity As New Security.SecurityClass
            _databaseName = oSecurity.Decrypt(oNode.SelectSingleNode("connectiondatabase").InnerText)
            _serverName = oSecurity.Decrypt(oNode.SelectSingleNode("connectionserver").InnerText)
            _portNumber = oSecurity.Decrypt(oNode.SelectSingleNode("connectionport").InnerText)
            _userName = oSecurity.Decrypt(oNode.SelectSingleNode("connectionusername").InnerText)
            _password = oSecurity.Decrypt(oNode.SelectSingleNode("connectionpassword").InnerText)
            If oNode.SelectSingleNode("connectiontype") IsNot Nothing Then
                ' The decrypted text must be an enum member name such as Trusted, which is how
                ' ToXML writes it. Enum.Parse throws on any other name, and a missing element
                ' defaults to Supplied.
                _connectionType = CType(System.Enum.Parse(_connectionType.GetType, oSecurity.Decrypt(oNode.SelectSingleNode("connectiontype").InnerText)), ConnectionType)
            Else
                _connectionType = ConnectionType.Supplied
            End If
        Else
            Throw New InvalidCastException("XML supplied cannot be cast to a connection string")
        End If
    End Sub

    Public Overrides Function ToXML() As String
        Dim sRet As New StringBuilder
        Dim oSecurity As New Security.SecurityClass
        ' Each value is encrypted and wrapped in CDATA, and FromXML reads it back through
        ' InnerText before decrypting. The tabs and CRLFs only affect layout.
        sRet.Append("		<connectionString>" & vbCrLf)
        sRet.Append("			<connectiondatabase><![CDATA[" & oSecurity.Encrypt(_databaseName) & "]]></connectiondatabase>" & vbCrLf)
        sRet.Append("			<connectionserver><![CDATA[" & oSecurity.Encrypt(_serverName) & "]]></connectionserver>" & vbCrLf)
        sRet.Append("			<connectionport><![CDATA[" & oSecurity.Encrypt(_portNumber) & "]]></connectionport>" & vbCrLf)
        sRet.Append("			<connectionusername><![CDATA[" & oSecurity.Encrypt(_userName) & "]]></connectionusername>" & vbCrLf)
        sRet.Append("			<connectionpassword><![CDATA[" & oSecurity.Encrypt(_password) & "]]></connectionpassword>" & vbCrLf)
        sRet.Append("			<connectiontype><![CDATA[" & oSecurity.Encrypt(_connectionType.ToString) & "]]></connectiontype>" & vbCrLf)
        sRet.Append("		</connectionString>" & vbCrLf)
        Return sRet.ToString
    End Function

    Public Overrides Function Equals(ByVal oConnection As ConnectionString) As Boolean

        ' Two SQL connection strings are equal when database, server and port match. User,
        ' password and connection type are ignored, and any other subclass compares unequal.
        If TypeOf oConnection Is SQLConnectionString Then
            If oConnection.Database <> _databaseName Then
                Return False
            End If
            If oConnection.Server <> _serverName Then
                Return False
            End If
            If oConnection.ServerPort <> _portNumber Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function


#End Region

End Class
