Imports System.Xml

''' <summary>
''' Base for provider-specific settings. The constructor fills the shared fields that subclasses
''' read when building connection strings and XML.
''' </summary>
Public MustInherit Class ConnectionString

    Friend _serverName As String = ""
    Friend _connectionType As ConnectionType
    Friend _userName As String = ""
    Friend _password As String = ""
    Friend _databaseName As String = ""
    Friend _portNumber As String = ""

#Region "ConnectionString NameSpace Members"

    Public MustOverride ReadOnly Property ConnectionString() As String


    Public MustOverride ReadOnly Property Database() As String
    Public MustOverride ReadOnly Property Server() As String
    Public MustOverride ReadOnly Property ServerPort() As String
    ''' <summary>
    ''' Creates a Xml string of the connection string
    ''' </summary>
    Public MustOverride Function ToXML() As String
    ''' <summary>
    ''' Populates a connection string from supplied XML node.
    ''' </summary>
    ''' <param name="oNode">A valid node of the proper XML, otherwise an Invalid Cast exception will be generated</param>
    Public MustOverride Sub FromXML(ByVal oNode As XmlNode)

    Public MustOverride Function Equals(ByVal oConnection As ConnectionString) As Boolean

    Sub New(ByVal pServer As String, ByVal pDataBase As String, ByVal pConnectionType As ConnectionType, Optional ByVal pUserName As String = Nothing, Optional ByVal pPassword As String = Nothing)

        ' A server given as "host,1433" is split into server "host" and port "1433". Without a
        ' comma the port becomes "0", which subclasses treat as no port. Any text after a second
        ' comma is dropped.
        Dim sSplit() As String
        sSplit = pServer.Split(","c)
        If sSplit.Length > 1 Then
            _serverName = sSplit(0)
            _portNumber = sSplit(1)
        Else
            _serverName = pServer
            _portNumber = "0"
        End If
        _databaseName = pDataBase
        _connectionType = pConnectionType
        ' Nothing or an empty string leaves the user name and password as empty strings.
        If pUserName <> Nothing Then _userName = pUserName
        If pPassword <> Nothing Then _password = pPassword

    End Sub

    Sub New(ByVal oNode As XmlNode)
        ' The subclass FromXML runs here, before the subclass constructor body.
        FromXML(oNode)
    End Sub

#End Region

End Class

Public Enum ConnectionType
    ''' <summary>
    ''' Use user/password from the supplied parameters
    ''' </summary>
    Supplied = 0
    ''' <summary>
    ''' Use trusted credentials from the security controller
    ''' </summary>
    Trusted = 1
    ''' <summary>
    ''' Always ask the user for password and ID
    ''' </summary>
    AlwaysAsk = 2
    NotSet = 3
End Enum
