''' <summary>
''' Holds one user-written description of a database object together with the object's name and type
''' and its parent's name and type, and turns it into a &lt;description&gt; XML fragment. The
''' element names and type strings written here (objectType, objectName, parentObjectType,
''' parentObjectName, userDescription, "Stored_Function", "Stored_Procedures") are exactly the ones
''' Documentor's loader checks when reading a comments file. If they change on one side only, saved
''' descriptions stop loading. The properties only read and write the five fields.
''' </summary>
Public Class UserDescription

    Private msDescription As String = ""
    Private msObjectName As String = ""
    ''' <summary>
    ''' With the parameterless constructor, an item describes a Database whose parent is a Server,
    ''' with empty names and text.
    ''' </summary>
    Private meObjectType As DocumentationObjectType = DocumentationObjectType.Database
    Private msParentName As String = ""
    Private meParentType As DocumentationObjectType = DocumentationObjectType.Server

    Public Sub New()

    End Sub

    Public Sub New(ByVal Description As String, ByVal ObjectName As String, ByVal ObjectType As DocumentationObjectType, ByVal ParentName As String, ByVal ParentObjectType As DocumentationObjectType)
        msDescription = Description
        msObjectName = ObjectName
        meObjectType = ObjectType
        meParentType = ParentObjectType
        msParentName = ParentName
    End Sub

    Public Property Decription() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Property ParentName() As String
        Get
            Return msParentName
        End Get
        Set(ByVal Value As String)
            msParentName = Value
        End Set
    End Property

    Public Property ObjectName() As String
        Get
            Return msObjectName
        End Get
        Set(ByVal Value As String)
            msObjectName = Value
        End Set
    End Property

    Public Property ObjectType() As DocumentationObjectType
        Get
            Return meObjectType
        End Get
        Set(ByVal Value As DocumentationObjectType)
            meObjectType = Value
        End Set
    End Property

    Public Property ParentObjectType() As DocumentationObjectType
        Get
            Return meParentType
        End Get
        Set(ByVal Value As DocumentationObjectType)
            meParentType = Value
        End Set
    End Property

    ''' <summary>
    ''' Each element goes on its own line, indented by tabs. Names and description pass through
    ''' SecurityElement.Escape so that markup characters become entities; for example, the object
    ''' name "A&amp;B" is written as "A&amp;amp;B". Type names are fixed literals and are not
    ''' escaped.
    ''' </summary>
    Public Function GetXML() As String

        Dim XML As String = vbTab & "<description>" & vbCrLf
        XML &= vbTab & vbTab & "<parentObjectType>" & GetObjectTypeName(meParentType) & "</parentObjectType>" & vbCrLf
        XML &= vbTab & vbTab & "<parentObjectName>" & System.Security.SecurityElement.Escape(msParentName) & "</parentObjectName>" & vbCrLf
        XML &= vbTab & vbTab & "<objectType>" & GetObjectTypeName(meObjectType) & "</objectType>" & vbCrLf
        XML &= vbTab & vbTab & "<objectName>" & System.Security.SecurityElement.Escape(msObjectName) & "</objectName>" & vbCrLf
        XML &= vbTab & vbTab & "<userDescription>" & System.Security.SecurityElement.Escape(msDescription) & "</userDescription>" & vbCrLf
        XML &= vbTab & "</description>" & vbCrLf

        Return XML

    End Function

    ''' <summary>
    ''' An enum value not listed here falls out of the Select, so the function returns Nothing.
    ''' Concatenating Nothing gives an empty element; for example, value 8 writes
    ''' &lt;objectType&gt;&lt;/objectType&gt;.
    ''' </summary>
    Private Function GetObjectTypeName(ByVal ObjectType As DocumentationObjectType) As String

        Select Case ObjectType
            Case DocumentationObjectType.Database
                Return "Database"
            Case DocumentationObjectType.Field
                Return "Field"
            Case DocumentationObjectType.Parameter
                Return "Parameter"
            Case DocumentationObjectType.Server
                Return "Server"
            Case DocumentationObjectType.StoredFunction
                Return "Stored_Function"
            Case DocumentationObjectType.StoredProcedure
                ' This is plural, unlike the other names. The loader compares against this exact
                ' string.
                Return "Stored_Procedures"
            Case DocumentationObjectType.Table
                Return "Table"
            Case DocumentationObjectType.View
                Return "View"
        End Select

    End Function

End Class
