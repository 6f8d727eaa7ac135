' Stand-in for System.DirectoryServices as IISSettings and IISManager (SolutionBuilder) call it
' on the IIS metabase (IIS://host/W3SVC, IIS://host/W3SVC/n/Root, IIS://host/Schema/AppIsolated).
' There is no IIS here and Mono's DirectoryServices is LDAP only. This plain stand-in serves this
' machine only, keeps one web site (1, "Default Web Site") and the virtual directories created
' under its Root in a file, IISMetabase.xml in the user's local application data folder.
Imports System.Collections
Imports System.Xml

Namespace Global.System.DirectoryServices

    Friend Class DirectoryEntry
        Implements IDisposable

        Private mPath As String
        Private mSchemaClassName As String
        Private mProperties As New PropertyCollection
        Private mDeleted As New ArrayList

        ''' <summary>
        ''' Unlike the framework's DirectoryEntry, which binds lazily and reports a bad path only on
        ''' first use, this stub checks the host and looks up the path in its constructor, and
        ''' throws at once.
        ''' </summary>
        Public Sub New(ByVal path As String)
            Dim sHost As String = path.Substring(path.IndexOf("//") + 2).Split("/"c)(0)
            If String.Compare(sHost, "localhost", True) <> 0 AndAlso String.Compare(sHost, Environment.MachineName, True) <> 0 Then
                Throw New Runtime.InteropServices.COMException("The server " & sHost & " could not be reached.")
            End If
            mPath = path.Substring(path.IndexOf("//") + 3 + sHost.Length).Trim("/"c)
            Dim oEntry As XmlElement = Find(Load(), mPath)
            If oEntry Is Nothing Then
                Throw New Runtime.InteropServices.COMException("The metabase path " & mPath & " was not found.")
            End If
            ReadEntry(oEntry)
        End Sub

        Private Sub New(ByVal pPath As String, ByVal pSchemaClassName As String)
            mPath = pPath
            mSchemaClassName = pSchemaClassName
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return mPath.Substring(mPath.LastIndexOf("/") + 1)
            End Get
        End Property

        Public ReadOnly Property SchemaClassName() As String
            Get
                Return mSchemaClassName
            End Get
        End Property

        Public ReadOnly Property Properties() As PropertyCollection
            Get
                Return mProperties
            End Get
        End Property

        Public ReadOnly Property Children() As DirectoryEntries
            Get
                Dim oList As New ArrayList
                For Each oEntry As XmlElement In Load().DocumentElement.ChildNodes
                    Dim sPath As String = oEntry.GetAttribute("Path")
                    If sPath.ToLower.StartsWith(mPath.ToLower & "/") AndAlso sPath.IndexOf("/", mPath.Length + 1) = -1 Then
                        Dim oChild As New DirectoryEntry(sPath, "")
                        oChild.ReadEntry(oEntry)
                        oList.Add(oChild)
                    End If
                Next
                Return New DirectoryEntries(Me, oList)
            End Get
        End Property

        Friend Function NewChild(ByVal pName As String, ByVal pSchemaClassName As String) As DirectoryEntry
            Return New DirectoryEntry(mPath & "/" & pName, pSchemaClassName)
        End Function

        ' AppCreate makes the entry an application; Delete(class, name) removes a child on the next commit.
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
            Select Case methodName.ToUpper
                Case "APPCREATE"
                    mProperties("AppRoot")(0) = "/LM/" & mPath
                    mProperties("AppIsolated")(0) = IIf(CBool(args(0)), 0, 2)
                Case "DELETE"
                    mDeleted.Add(CStr(args(1)))
                Case Else
                    Throw New NotSupportedException("The metabase has no method " & methodName & ".")
            End Select
            Return Nothing
        End Function

        Public Sub CommitChanges()
            Dim oDocument As XmlDocument = Load()
            For Each sName As String In mDeleted
                For i As Integer = oDocument.DocumentElement.ChildNodes.Count - 1 To 0 Step -1
                    Dim oEntry As XmlElement = CType(oDocument.DocumentElement.ChildNodes(i), XmlElement)
                    Dim sPath As String = oEntry.GetAttribute("Path").ToLower & "/"
                    If sPath.StartsWith((mPath & "/" & sName & "/").ToLower) Then oDocument.DocumentElement.RemoveChild(oEntry)
                Next
            Next
            mDeleted.Clear()
            Dim oThis As XmlElement = Find(oDocument, mPath)
            If oThis Is Nothing Then
                oThis = oDocument.CreateElement("Entry")
                oDocument.DocumentElement.AppendChild(oThis)
            End If
            oThis.RemoveAll()
            oThis.SetAttribute("Path", mPath)
            oThis.SetAttribute("Class", mSchemaClassName)
            For Each sName As String In mProperties.Names
                For Each oValue As Object In mProperties(sName).Values
                    Dim oProperty As XmlElement = oDocument.CreateElement("Property")
                    oProperty.SetAttribute("Name", sName)
                    oProperty.InnerText = CStr(oValue)
                    oThis.AppendChild(oProperty)
                Next
            Next
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(StoreFile))
            oDocument.Save(StoreFile)
        End Sub

        ''' <summary>
        ''' This is empty here because nothing native is held, whereas the framework's Dispose
        ''' releases the bound COM object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Sub ReadEntry(ByVal oEntry As XmlElement)
            mSchemaClassName = oEntry.GetAttribute("Class")
            For Each oProperty As XmlElement In oEntry.ChildNodes
                mProperties(oProperty.GetAttribute("Name")).Values.Add(oProperty.InnerText)
            Next
        End Sub

        Private Shared Function StoreFile() As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "IISMetabase.xml")
        End Function

        ' The store, or, before anything was created, the one web site of this machine.
        Private Shared Function Load() As XmlDocument
            Dim oDocument As New XmlDocument
            If IO.File.Exists(StoreFile) Then
                oDocument.Load(StoreFile)
            Else
                oDocument.LoadXml("<Metabase><Entry Path=""W3SVC"" Class=""IIsWebService"" />" & _
                    "<Entry Path=""W3SVC/1"" Class=""IIsWebServer""><Property Name=""ServerComment"">Default Web Site</Property></Entry>" & _
                    "<Entry Path=""W3SVC/1/Root"" Class=""IIsWebVirtualDir""><Property Name=""Path"">/var/www</Property></Entry>" & _
                    "<Entry Path=""Schema/AppIsolated"" Class=""IIsSchemaProperty""><Property Name=""Syntax"">Boolean</Property></Entry></Metabase>")
            End If
            Return oDocument
        End Function

        Private Shared Function Find(ByVal oDocument As XmlDocument, ByVal sPath As String) As XmlElement
            For Each oEntry As XmlElement In oDocument.DocumentElement.ChildNodes
                If String.Compare(oEntry.GetAttribute("Path"), sPath, True) = 0 Then Return oEntry
            Next
            Return Nothing
        End Function
    End Class

    Friend Class DirectoryEntries
        Implements IEnumerable

        Private mParent As DirectoryEntry
        Private mList As ArrayList

        Friend Sub New(ByVal pParent As DirectoryEntry, ByVal pList As ArrayList)
            mParent = pParent
            mList = pList
        End Sub

        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Return mParent.NewChild(name, schemaClassName)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator
        End Function
    End Class

    Friend Class PropertyCollection
        Private mValues As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Private mNames As New ArrayList

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                If Not mValues.ContainsKey(propertyName) Then
                    mValues(propertyName) = New PropertyValueCollection
                    mNames.Add(propertyName)
                End If
                Return CType(mValues(propertyName), PropertyValueCollection)
            End Get
        End Property

        Friend ReadOnly Property Names() As ArrayList
            Get
                Return mNames
            End Get
        End Property
    End Class

    Friend Class PropertyValueCollection
        Friend Values As New ArrayList

        Public Property Value() As Object
            Get
                ' With several values, this stub returns only the first, whereas the framework's
                ' Value returns them all as an object array.
                If Values.Count = 0 Then Return Nothing
                Return Values(0)
            End Get
            Set(ByVal value As Object)
                ' The framework's setter leaves the collection empty for Nothing and adds each
                ' element of an array, but this stub stores the value, Nothing or array, as one
                ' item.
                Values.Clear()
                Values.Add(value)
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return Values(index)
            End Get
            Set(ByVal value As Object)
                ' Setting at an index equal to Count appends here, whereas the framework's
                ' collection throws ArgumentOutOfRangeException for any index outside 0 to Count -
                ' 1.
                If index = Values.Count Then Values.Add(value) Else Values(index) = value
            End Set
        End Property
    End Class
End Namespace
