' Builds Jet OLEDB connection strings for Access database files from the shared fields that the
' base constructor fills in. The file path is kept as the server, the connection type decides what
' is appended after it, and equality compares database, server and port.
Imports System.Xml

Public Class AccessConnectionString
    Inherits ConnectionString


    Public Sub New(ByVal pServer As String, ByVal pConnectionType As ConnectionType, Optional ByVal pUserName As String = Nothing, Optional ByVal pPassword As String = Nothing)
        MyBase.new(pServer, "", pConnectionType, pUserName, pPassword)
        ' The base constructor splits pServer at its first comma into server and port. Reassigning
        ' here keeps the whole argument as the data source, so C:\data\a,b.mdb stays intact even
        ' though the port field still holds b.mdb.
        _serverName = pServer
    End Sub


#Region "ConnectionString NameSpace Members"

    Public Overrides ReadOnly Property ConnectionString() As String
        Get
            Dim sRet As String
            sRet = "Provider=Microsoft.Jet.OLEDB.4.0"
            sRet = sRet & ";Data Source=" & _serverName
            ' Supplied appends user and password, and Trusted names system.mdw as the workgroup
            ' file. AlwaysAsk and NotSet append nothing, e.g. Trusted with C:\a.mdb gives
            ' Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\a.mdb;Jet OLEDB:System
            ' Database=system.mdw.
            Select Case _connectionType
                Case ConnectionType.AlwaysAsk
                Case ConnectionType.Supplied
                    sRet &= ";User ID=" & _userName & ";Password=" & _password
                Case ConnectionType.Trusted
                    sRet = sRet & ";Jet OLEDB:System Database=system.mdw"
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


    End Sub

    Public Overrides Function ToXML() As String

    End Function

    ''' <summary>
    ''' Only another AccessConnectionString can match, and credentials and connection type are not
    ''' compared.
    ''' </summary>
    Public Overrides Function Equals(ByVal oConnection As ConnectionString) As Boolean

        If TypeOf oConnection Is AccessConnectionString Then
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
