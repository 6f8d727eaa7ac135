Imports ServersDLL.ConnectionString
''' <summary>
''' One database with its schema objects. Type defaults to "MSSQL".
''' </summary>
Public Class Database
    Private mName As String
    ''' <summary>
    ''' Tables, stored procedures, functions, views, UDTs, types and relationships start as empty
    ''' collections here. The two name-only constructors keep them. The collection constructors
    ''' overwrite four of them with whatever the caller passes, Nothing included.
    ''' </summary>
    Private mTables As New TableCollection
    Private mStoredProcs As New StoredProcCollection
    Private mStoredFunctions As New StoredFunctionCollection
    Private mViews As New ViewCollection
    Private mUDTs As New UDTCollection
    ''' <summary>
    ''' Holds a new GUID string from every constructor. It changes only through the ID setter, which
    ''' Clone uses to give a copy its source's identity. DatabaseCollection.FindByID matches it
    ''' ignoring case.
    ''' </summary>
    Private mID As String
    Private mDescription As String
    ''' <summary>
    ''' The first four constructors keep "MSSQL". The last constructor overwrites it with pType even
    ''' when that is Nothing, and DatabaseCollection.LoadXML sets it from the type element.
    ''' </summary>
    Private mType As String = "MSSQL"
    Private mTypes As New TypeCollection
    ''' <summary>
    ''' Nothing after every constructor except the one that takes it. GetXML calls ToXML on it and
    ''' DatabaseCollection.FindByConnectionString calls Equals on it, so it must be set before
    ''' either runs.
    ''' </summary>
    Private mConnectionString As ConnectionString.ConnectionString
    ''' <summary>
    ''' GetXML does not write it, so it is lost on a save and reload. Only Clone carries it over.
    ''' </summary>
    Private mTypeScript As String
    ''' <summary>
    ''' No constructor takes relationships, so this empty collection stays until the Relationships
    ''' setter or DatabaseCollection.LoadXML replaces it.
    ''' </summary>
    Private mRelationships As New RelationshipCollection
    Private mStoredProcedureScript As String = Nothing

    Public Property StoredProcedureScript() As String
        Get
            Return mStoredProcedureScript
        End Get
        Set(ByVal Value As String)
            mStoredProcedureScript = Value
        End Set
    End Property


    ''' <summary>
    ''' Can return Nothing after the last constructor is called without pTypes, so callers that
    ''' enumerate it should check first.
    ''' </summary>
    Public Property Types() As TypeCollection
        Get
            Return mTypes
        End Get
        Set(ByVal Value As TypeCollection)
            mTypes = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return mDescription
        End Get

        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

    Public Sub New(ByVal pName As String)
        Me.mName = pName
        ' Two databases built with the same name get different IDs. For example, two calls to New
        ' Database("Sales") give two distinct GUID strings, so FindByID tells them apart while
        ' FindByName returns only the first.
        mID = System.Guid.NewGuid.ToString


    End Sub

    Public Sub New(ByVal pName As String, ByVal pConnectionString As ConnectionString.ConnectionString)
        Me.mName = pName
        mConnectionString = pConnectionString
        mID = System.Guid.NewGuid.ToString
    End Sub

    ''' <summary>
    ''' The collections passed in are stored as given, not copied, so the caller shares them.
    ''' </summary>
    Public Sub New(ByVal pName As String, ByVal pTables As TableCollection, ByVal pStoredProcs As StoredProcCollection, ByVal pStoredFunctions As StoredFunctionCollection, ByVal pViews As ViewCollection)
        Me.mName = pName
        mTables = pTables
        mStoredProcs = pStoredProcs
        mStoredFunctions = pStoredFunctions
        mViews = pViews
        mID = System.Guid.NewGuid.ToString

    End Sub

    ''' <summary>
    ''' Adds only the description, so Type keeps the "MSSQL" default.
    ''' </summary>
    Public Sub New(ByVal pName As String, ByVal pTables As TableCollection, ByVal pStoredProcs As StoredProcCollection, ByVal pStoredFunctions As StoredFunctionCollection, ByVal pViews As ViewCollection, ByVal pDescription As String)
        Me.mName = pName
        mTables = pTables
        mStoredProcs = pStoredProcs
        mStoredFunctions = pStoredFunctions
        mViews = pViews
        mID = System.Guid.NewGuid.ToString
        mDescription = pDescription
    End Sub

    ''' <summary>
    ''' Omitting pTypes sets Types to Nothing, replacing the empty collection from the field
    ''' initializer.
    ''' </summary>
    Public Sub New(ByVal pName As String, ByVal pTables As TableCollection, ByVal pStoredProcs As StoredProcCollection, ByVal pStoredFunctions As StoredFunctionCollection, ByVal pViews As ViewCollection, ByVal pDescription As String, ByVal pType As String, Optional ByVal pTypes As TypeCollection = Nothing)
        Me.mName = pName
        mTables = pTables
        mStoredProcs = pStoredProcs
        mStoredFunctions = pStoredFunctions
        mViews = pViews
        mID = System.Guid.NewGuid.ToString
        mDescription = pDescription
        mType = pType
        mTypes = pTypes

    End Sub

    ''' <summary>
    ''' Read-only after construction. The collections' Replace, FindByName and SetDescription
    ''' key on it.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get

    End Property


    ''' <summary>
    ''' Like the other collection setters, this accepts Nothing. GetXML enumerates this collection
    ''' without checking, so Nothing here makes GetXML throw. Clone, by contrast, skips a Nothing
    ''' collection.
    ''' </summary>
    Public Property Tables() As TableCollection
        Get
            Return mTables
        End Get
        Set(ByVal Value As TableCollection)
            mTables = Value
        End Set
    End Property


    Public Property StoredProcedures() As StoredProcCollection
        Get
            Return mStoredProcs
        End Get
        Set(ByVal Value As StoredProcCollection)
            mStoredProcs = Value
        End Set
    End Property

    Public Property StoredFunctions() As StoredFunctionCollection
        Get
            Return mStoredFunctions
        End Get
        Set(ByVal Value As StoredFunctionCollection)
            mStoredFunctions = Value
        End Set
    End Property

    Public Property Views() As ViewCollection
        Get
            Return mViews
        End Get
        Set(ByVal Value As ViewCollection)
            mViews = Value

        End Set
    End Property

    ''' <summary>
    ''' Writable so that Clone can copy identity. Changing it affects later FindByID lookups in any
    ''' DatabaseCollection that holds this instance.
    ''' </summary>
    Public Property ID() As String
        Get
            Return mID
        End Get
        Set(ByVal Value As String)
            mID = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return mType
        End Get
        Set(ByVal Value As String)
            mType = Value
        End Set
    End Property

    Public Property ConnectionString() As ConnectionString.ConnectionString
        Get
            Return mConnectionString
        End Get
        Set(ByVal Value As ConnectionString.ConnectionString)
            mConnectionString = Value
        End Set
    End Property

    Public Property TypeScript() As String
        Get
            Return mTypeScript
        End Get
        Set(ByVal value As String)
            mTypeScript = value
        End Set
    End Property

    Public Property Relationships() As RelationshipCollection
        Get
            Return mRelationships
        End Get
        Set(ByVal value As RelationshipCollection)
            mRelationships = value
        End Set
    End Property

    ''' <summary>
    ''' Writes name, id, type and connection string, then tables, views, procedures, functions
    ''' and relationships. Types, TypeScript, StoredProcedureScript and Description are not
    ''' written. mConnectionString must be set, since ToXML is called on it directly.
    ''' </summary>
    Public Function GetXML() As String

        Dim t As String = vbTab & "<database>" & vbCrLf
        Dim oTemp As Table
        Dim oTempView As View
        Dim oTempProc As StoredProc
        Dim oTempFunction As StoredFunction
        Dim oTempRelationship As Relationship
        ' DatabaseCollection.LoadXML reads name and type back by these element names. The id is
        ' written but never read, so reloading assigns a new GUID.
        t &= vbTab & vbTab & "<name>" & mName & "</name>" & vbCrLf
        t &= vbTab & vbTab & "<id>" & mID & "</id>" & vbCrLf
        t &= vbTab & vbTab & "<type>" & mType & "</type>" & vbCrLf

        ' The returned text is placed verbatim between type and tables. DatabaseCollection.LoadXML
        ' skips any database without a connectionString child, so this output decides whether the
        ' entry reloads.
        t &= mConnectionString.ToXML


        t &= vbTab & vbTab & "<tables>" & vbCrLf
        ' The wrapper is written even when the collection is empty. For example, a database with
        ' no tables still emits an opening tables line followed directly by the closing one.
        For Each oTemp In mTables
            t &= oTemp.GetXML
        Next
        t &= vbTab & vbTab & "</tables>" & vbCrLf

        t &= vbTab & vbTab & "<views>" & vbCrLf
        For Each oTempView In mViews
            t &= oTempView.GetXML()
        Next
        t &= vbTab & vbTab & "</views>" & vbCrLf


        t &= vbTab & vbTab & "<procedures>" & vbCrLf
        For Each oTempProc In mStoredProcs
            t &= oTempProc.GetXML
        Next
        t &= vbTab & vbTab & "</procedures>" & vbCrLf

        t &= vbTab & vbTab & "<functions>" & vbCrLf
        For Each oTempFunction In mStoredFunctions
            t &= oTempFunction.GetXML
        Next
        t &= vbTab & vbTab & "</functions>" & vbCrLf


        ' Relationships go last. On reload, RelationshipCollection.LoadXML is the one child loader
        ' called without the token file.
        t &= vbTab & vbTab & "<relationships>" & vbCrLf
        For Each oTempRelationship In mRelationships
            t &= oTempRelationship.GetXML
        Next
        t &= vbTab & vbTab & "</relationships>" & vbCrLf

        t &= vbTab & "</database>" & vbCrLf
        Return t
    End Function

    ''' <summary>
    ''' Deep copy that keeps the same ID. A child collection that is Nothing is not copied, so
    ''' the clone keeps the empty collection from its field initializers.
    ''' </summary>
    Public Function Clone() As Database
        Dim oTempDatabase As New Database(mName, mConnectionString)

        If Not mStoredFunctions Is Nothing Then
            oTempDatabase.StoredFunctions = mStoredFunctions.Clone
        End If

        If Not mTables Is Nothing Then
            oTempDatabase.Tables = mTables.Clone
        End If

        If Not mViews Is Nothing Then
            oTempDatabase.Views = mViews.Clone
        End If

        If Not mStoredProcs Is Nothing Then
            oTempDatabase.StoredProcedures = mStoredProcs.Clone
        End If

        If Not mRelationships Is Nothing Then
            oTempDatabase.Relationships = mRelationships.Clone
        End If

        ' Needed because the constructor used above leaves Type at "MSSQL". Without this line, a
        ' clone of a database of any other type would change type.
        oTempDatabase.Type = mType
        ' Copying the ID lets the clone stand in for the source, so a DatabaseCollection.FindByID
        ' lookup finds whichever of the two comes first.
        oTempDatabase.ID = mID

        ' Types is shared by reference, not cloned, so edits through either database show in
        ' both. When it is Nothing, the clone keeps its own empty TypeCollection.
        If Not mTypes Is Nothing Then
            oTempDatabase.Types = mTypes
        End If

        ' These are strings, which cannot be changed in place, so copying the reference gives the
        ' clone independent values.
        oTempDatabase.TypeScript = mTypeScript
        oTempDatabase.StoredProcedureScript = mStoredProcedureScript
        ' Description is copied even though GetXML never writes it, so it survives cloning but not
        ' a save and reload.
        oTempDatabase.Description = mDescription
        Return oTempDatabase
    End Function

End Class
