' Models a server as a name, a GUID identity, a DatabaseCollection and several generated script
' strings, and keeps servers in ServerCollection, which loads them from and saves them to an XML
' file. Loading reads "servers/server" nodes, creates each Server with a new empty
' DatabaseCollection and lets that collection parse the node's "databases/database" children.
' GetXML writes back only each server's name and databases, so IDs, descriptions, scripts and
' app-type settings do not survive a save and reload, and reloaded servers get new GUIDs. Clone on
' both types makes deep copies through DatabaseCollection.Clone.
Imports ServersDLL.ConnectionString
Imports System.IO
Public Class Server

    Private mName As String
    Private mDatabases As DatabaseCollection
    Private mID As String
    Private mDescription As String
    Private mMainFormScript As String
    Private mSupportingScript As String
    Private mAboutScript As String
    ''' <summary>
    ''' Stays UnKnown until a caller sets GeneratedApplicationType.
    ''' </summary>
    Private mGeneratedAppType As GeneratedAppType = GeneratedAppType.UnKnown
    Private mMobileAppGenerated As Boolean = False
    Private mMobileMainForm As String
    Private mMobileModMain As String

    Public Sub New(ByVal pName As String, ByVal pDatabases As DatabaseCollection)
        Me.mName = pName
        mDatabases = pDatabases
        ' Each new Server gets a fresh GUID string; Clone then overwrites it so that a copy keeps
        ' the source's ID.
        mID = System.Guid.NewGuid.ToString
    End Sub
    Public Sub New(ByVal pName As String, ByVal pDatabases As DatabaseCollection, ByVal pDescription As String)
        Me.mName = pName
        mDatabases = pDatabases
        mID = System.Guid.NewGuid.ToString
        mDescription = pDescription
    End Sub

    Public Property Description() As String
        Get
            Return mDescription
        End Get

        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property DatabaseCollection() As DatabaseCollection
        Get
            Return mDatabases
        End Get
        Set(ByVal Value As DatabaseCollection)
            mDatabases = Value
        End Set
    End Property

    Public Property ID() As String
        Get
            Return mID
        End Get
        Set(ByVal Value As String)
            mID = Value
        End Set
    End Property

    Public Property SupportingScript() As String
        Get
            Return mSupportingScript
        End Get
        Set(ByVal value As String)
            mSupportingScript = value
        End Set
    End Property

    Public Property MainFormScript() As String
        Get
            Return mMainFormScript
        End Get
        Set(ByVal value As String)
            mMainFormScript = value
        End Set
    End Property

    Public Property AboutScript() As String
        Get
            Return mAboutScript
        End Get
        Set(ByVal value As String)
            mAboutScript = value
        End Set
    End Property

    Public Property GeneratedApplicationType() As GeneratedAppType
        Get
            Return mGeneratedAppType
        End Get
        Set(ByVal Value As GeneratedAppType)
            mGeneratedAppType = Value
        End Set
    End Property
    Public Property MobileAppGenerated() As Boolean
        Get
            Return mMobileAppGenerated
        End Get
        Set(ByVal Value As Boolean)
            mMobileAppGenerated = Value
        End Set
    End Property
    Public Property MobileModMain() As String
        Get
            Return mMobileModMain
        End Get
        Set(ByVal Value As String)
            mMobileModMain = Value
        End Set
    End Property
    Public Property MobileMainForm() As String
        Get
            Return mMobileMainForm
        End Get
        Set(ByVal Value As String)
            mMobileMainForm = Value
        End Set
    End Property

    Public Function Clone() As Server
        ' The database collection is cloned rather than shared, so changes to the copy's databases
        ' leave the source untouched.
        Dim oTemp As New Server(mName, mDatabases.Clone, mDescription)
        ' Puts back the source ID in place of the GUID the constructor has just generated.
        oTemp.ID = mID
        oTemp.GeneratedApplicationType = mGeneratedAppType
        oTemp.MainFormScript = mMainFormScript
        oTemp.AboutScript = mAboutScript
        oTemp.SupportingScript = mSupportingScript
        oTemp.MobileAppGenerated = mMobileAppGenerated
        oTemp.MobileMainForm = mMobileMainForm
        oTemp.MobileModMain = mMobileModMain

        Return oTemp
    End Function
End Class

Public Class ServerCollection
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' LoadFromXML reads its path from here; only the loading constructor sets it, so a collection
    ''' made with New() or Clone has no file name.
    ''' </summary>
    Private mFileName As String


    Public Sub New()

    End Sub

    ''' <summary>
    ''' mFileName must be set before LoadFromXML runs, because that method reads the field. NoLoad
    ''' leaves the collection empty, and any other LoadServerType value only stores the file name.
    ''' Exceptions are rethrown unchanged.
    ''' </summary>
    Public Sub New(ByVal pLoad As LoadServerType, ByVal sFileName As String, ByVal TokenFile As String)
        Try
            mFileName = sFileName
            Select Case pLoad

                Case LoadServerType.NoLoad
                    Me.List.Clear()
                    Exit Sub
                Case LoadServerType.LoadFromXML
                    LoadFromXML(TokenFile)
            End Select


        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub SaveLoadedServers(ByVal FileName As String)
        ' Writes to the path given here, which need not be the file the servers were loaded from.
        save(FileName, GetXML)
    End Sub

    ''' <summary>
    ''' Builds the wrapper elements itself instead of calling DatabaseCollection.GetXML and nests
    ''' "&lt;databases&gt;" two tabs deep under each "&lt;server&gt;". This layout is the one
    ''' LoadFromXML and DatabaseCollection.LoadXML select when reading.
    ''' </summary>
    Public Function GetXML() As String
        Dim t As String = "<servers>" & vbCrLf
        Dim i As Integer
        Dim oServer As Server
        Dim oDB As Database

        For i = 0 To Me.List.Count - 1
            oServer = CType(Me.List.Item(i), Server)

            t &= "<server>" & vbCrLf
            t &= vbTab & "<name>" & oServer.Name & "</name>" & vbCrLf

            t &= vbTab & vbTab & "<databases>" & vbCrLf
            For Each oDB In oServer.DatabaseCollection
                t &= oDB.GetXML
            Next
            t &= vbTab & vbTab & "</databases>" & vbCrLf
            t &= "</server>" & vbCrLf
        Next
        t &= "</servers>" & vbCrLf

        Return t
    End Function

    Public Sub LoadFromXML(ByVal TokenFile As String)
        Dim oDoc As New Xml.XmlDocument
        Dim oServer As Server
        Dim oTempSecurity As Security.SecurityClass = New Security.SecurityClass

        Try

            ' A missing file, or one that fails to parse, ends the load without an error and
            ' leaves the collection as it was.
            If File.Exists(mFileName) = False Then
                Exit Sub
            End If

            Try
                oDoc.Load(mFileName)
            Catch ex As Exception
                Exit Sub
            End Try

            Dim nList As Xml.XmlNodeList
            Dim oNode As Xml.XmlNode
            nList = oDoc.SelectNodes("servers/server")
            If nList Is Nothing Then
                Exit Sub
            End If
            For Each oNode In nList
                ' Server nodes without a name child are skipped. Servers are appended to the list,
                ' which is never cleared first, so loading twice leaves duplicate entries.
                If Not oNode.SelectSingleNode("name") Is Nothing Then
                    oServer = New Server(oNode.SelectSingleNode("name").InnerText, New DatabaseCollection)

                    oServer.DatabaseCollection.LoadXML(oNode, TokenFile)

                    Add(oServer)
                End If

            Next
        Catch ex As Exception
            Throw ex


        End Try

    End Sub

    Public Sub Add(ByVal oItem As Server)
        List.Add(oItem)
    End Sub


    ''' <summary>
    ''' An index equal to or above Count throws "Invalid Index".
    ''' </summary>
    Public Sub Remove(ByVal Index As Int32)
        If Index < Me.List.Count Then
            List.RemoveAt(Index)
        Else
            Throw New Exception("Invalid Index")
        End If
    End Sub

    ''' <summary>
    ''' Matches on exact, case-sensitive Name and replaces the server in place, so its position is
    ''' kept; if no server has that name, an exception is thrown.
    ''' </summary>
    Public Sub Replace(ByVal oItem As Server)
        Dim i As Integer
        Dim oServer As Server

        For i = 0 To Me.List.Count - 1
            oServer = CType(Me.List.Item(i), Server)

            If oServer.Name = oItem.Name Then
                Me.List.RemoveAt(i)
                Me.List.Insert(i, oItem)
                Exit Sub
            End If
        Next

        Throw New Exception("Unable to Replace Item")
    End Sub
    Public Function FindByID(ByVal pID As String) As Server
        Dim oServer As Server

        For Each oServer In List
            ' The comparison is exact and case-sensitive, unlike DatabaseCollection.FindByID.
            If oServer.ID = pID Then
                Return oServer
            End If
        Next
        Return Nothing
    End Function


    Public Function FindByName(ByVal pName As String) As Server
        Dim oServer As Server

        For Each oServer In List
            If oServer.Name = pName Then
                Return oServer
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates every server with that exact name; if none match, nothing changes.
    ''' </summary>
    Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)
        Dim oServer As Server

        For Each oServer In Me.List
            If oServer.Name = pName Then
                oServer.Description = pDescription
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each item is a deep copy made by Server.Clone; mFileName is left unset in the new
    ''' collection.
    ''' </summary>
    Public Function Clone() As ServerCollection
        Dim oTempServers As New ServerCollection
        Dim oServer As Server

        For Each oServer In Me.List
            oTempServers.Add(oServer.Clone)
        Next

        Return oTempServers

    End Function

    Default ReadOnly Property Item(ByVal Index As Int32) As Server
        Get
            If Index >= Me.List.Count Then
                Throw New Exception("Invalid Index")
            Else
                Return CType(Me.List.Item(Index), Server)
            End If
        End Get
    End Property

    Private Sub save(ByVal sFileName As String, ByVal sXML As String)
        ' FileMode.Create makes a new file or truncates an existing one.
        Dim oFs As New FileStream(sFileName, FileMode.Create)
        ' Encoding.ASCII turns any non-ASCII character into "?". The byte count comes from the
        ' same encoding, so the whole encoded buffer is written.
        oFs.Write(System.Text.Encoding.ASCII.GetBytes(sXML), 0, System.Text.Encoding.ASCII.GetByteCount(sXML))
        oFs.Close()
    End Sub

End Class
