Imports ServersDLL.DBAccess
Imports ServersDLL.DataSource

''' <summary>
''' Holds one stored procedure: its name, SQL script, highlighted script, parameters and saved
''' metadata. The type defaults to UnKnown unless the six-argument constructor is used.
''' </summary>
Public Class StoredProc
	Private m_strName As String
	Private m_sID As String
	Private m_strScript As String
       Private m_strDisplayScript As String
       Private m_oParameters As New ParametersCollection()
	Private m_sOwner As String
	Private m_strDescription As String
	Private m_strCreateDate As String
       ''' <summary>
       ''' The type stays UnKnown for the first two constructors and for every procedure made by
       ''' StoredProcCollection.LoadXML.
       ''' </summary>
       Private m_eType As PROCTYPE = PROCTYPE.UnKnown
       Private m_oHighligher As HighLighter

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Creates a new storedproc object
	''' </summary>
	''' <param name="pScript">The script needed for the storedproc</param>
	''' <param name="pParameters">The parameters needed for the stored proc</param>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
       Public Sub New(ByVal pHighlighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pParameters As ParametersCollection)
           Me.m_strName = pName
		Me.m_strScript = pScript
           ' Unlike Table, a stored procedure highlights its script as soon as it is built.
           ' pHighlighter must therefore not be Nothing even if the script is never changed.
           Me.m_strDisplayScript = pHighlighter.HighlightScript(pScript)
		Me.m_oParameters = pParameters
           ' Every new procedure gets a fresh GUID. Clone copies the source ID over it
           ' afterwards.
           Me.m_sID = Guid.NewGuid.ToString
           ' The highlighter is kept so that later Script assignments can rebuild DisplayScript.
           Me.m_oHighligher = pHighlighter
	End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Creates a new storedproc object
       ''' </summary>
       ''' <param name="pScript">The script needed for the storedproc</param>
       ''' <param name="pParameters">The parameters needed for the stored proc</param>
       ''' <param name="pDescription">The description of the storedproc</param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Sub New(ByVal pHighlighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pParameters As ParametersCollection, ByVal pDescription As String)
           Me.m_strName = pName
           Me.m_strScript = pScript
           Me.m_strDisplayScript = pHighlighter.HighlightScript(pScript)
           Me.m_oParameters = pParameters
           Me.m_sID = Guid.NewGuid.ToString
           Me.m_strDescription = pDescription
           Me.m_oHighligher = pHighlighter
       End Sub
       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Creates a new storedproc object
       ''' </summary>
       ''' <param name="pScript">The script needed for the storedproc</param>
       ''' <param name="pParameters">The parameters needed for the stored proc</param>
       ''' <param name="pDescription">The description of the storedproc</param>
       ''' <param name="pType">The type of SP that this is (insert update delete select etc.)</param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Sub New(ByVal pHighlighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pParameters As ParametersCollection, ByVal pDescription As String, ByVal pType As PROCTYPE)
           Me.m_strName = pName
           Me.m_strScript = pScript
           Me.m_strDisplayScript = pHighlighter.HighlightScript(pScript)
           Me.m_oParameters = pParameters
           Me.m_sID = Guid.NewGuid.ToString
           Me.m_strDescription = pDescription
           Me.m_eType = pType
           Me.m_oHighligher = pHighlighter
       End Sub
#Region " Accessors "
#Region " Properties "
       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The description of the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The description of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Description() As String
           Get
               Return Me.m_strDescription
           End Get
           Set(ByVal Value As String)
               Me.m_strDescription = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The ID of the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The ID of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property ID() As String
           Get
               Return Me.m_sID
           End Get
           Set(ByVal Value As String)
               Me.m_sID = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The name of the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The name of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Name() As String
           Get
               Return Me.m_strName
           End Get
           Set(ByVal Value As String)
               Me.m_strName = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The script of the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The script of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Script() As String
           Get
               Return Me.m_strScript
           End Get
           Set(ByVal Value As String)
               ' The raw script is stored before highlighting here, which is the opposite order
               ' from Table. If HighlightScript throws, Script holds the new text while
               ' DisplayScript keeps the old one.
               Me.m_strScript = Value
               Me.m_strDisplayScript = Me.m_oHighligher.HighlightScript(Value)
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The highlighted script for the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The highlighted script for the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public ReadOnly Property DisplayScript() As String
           Get
               Return Me.m_strDisplayScript
           End Get
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The parameters belonging to the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The parameters belonging to the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Parameters() As ParametersCollection
           Get
               Return Me.m_oParameters
           End Get
           Set(ByVal Value As ParametersCollection)
               ' The collection is stored as given; the setter does not copy it.
               Me.m_oParameters = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The user that owns the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The user that owns the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Owner() As String
           Get
               Return Me.m_sOwner
           End Get
           Set(ByVal Value As String)
               Me.m_sOwner = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The date that the selected item was created
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The date that the selected item was created"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property CreateDate() As String
           Get
               Return Me.m_strCreateDate
           End Get
           Set(ByVal Value As String)
               Me.m_strCreateDate = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The type of the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BindableAttribute(False), System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Stored Procedure Properties"), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The type of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Type() As PROCTYPE
           Get
               Return Me.m_eType
           End Get
           Set(ByVal Value As PROCTYPE)
               Me.m_eType = Value
           End Set
       End Property

#End Region
#End Region

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Returns the XML needed to generate a storedproc
	''' </summary>
	''' <returns></returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Function GetXML() As String
		' Writes one <storedProcedure> element with CR LF after every line. The description
		' and type are not written, so a reload leaves the description empty and the type
		' UnKnown.
		Dim sReturn As String = "" & ControlChars.Tab & "<storedProcedure>" & chr(13) & Chr(10)
		sReturn &= ControlChars.Tab & ControlChars.Tab & "<name>" & System.Security.SecurityElement.Escape(Me.m_strName) & "</name>" & Chr(13) & Chr(10)
           ' CDATA keeps the SQL readable without escaping. LoadXML reads it back through
           ' InnerText.
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<script><![CDATA[" & Replace(Me.m_strScript, "]]>", "]]]]><![CDATA[>") & "]]></script>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<id>" & Me.m_sID & "</id>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<createDate>" & System.Security.SecurityElement.Escape(Me.m_strCreateDate) & "</createDate>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<owner>" & System.Security.SecurityElement.Escape(Me.m_sOwner) & "</owner>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<parameters>" & Chr(13) & Chr(10)
           Dim oParameter As Parameters
           For Each oParameter In m_oParameters
               ' The same False flag is passed to Parameters.LoadXML in
               ' StoredProcCollection.LoadXML. Keep the two calls in step.
               sReturn &= oParameter.GetXML(False)
           Next
           sReturn &= ControlChars.Tab & ControlChars.Tab & "</parameters>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & "</storedProcedure>" & chr(13) & Chr(10)

           Return sReturn
       End Function


       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' To enable cloning method
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Function Clone() As StoredProc
           ' The parameters are cloned, while the highlighter is shared. Passing the script
           ' through the constructor makes the clone recompute its display script.
           Dim oStoredProc As New StoredProc(Me.m_oHighligher, Me.m_strName, Me.m_strScript, m_oParameters.Clone, Me.m_strDescription, Me.m_eType)
           oStoredProc.CreateDate = Me.m_strCreateDate
           ' The fresh GUID from the constructor is replaced so FindByID matches the copy under
           ' the original's ID.
           oStoredProc.ID = Me.m_sID
           oStoredProc.Owner = Me.m_sOwner
           Return oStoredProc
       End Function
   End Class
   ''' <summary>
   ''' This class represents a collection of StoredProc objects
   ''' </summary>
   ''' <remarks>
   ''' </remarks>
   Public Class StoredProcCollection
       Inherits System.Collections.CollectionBase

#Region " Accessors "

       ''' <summary>
       ''' Adds an item to myself
       ''' </summary>
       ''' <param name="oItem">The item (storedproc) to be added</param>
       ''' <remarks>
       ''' </remarks>
       Public Overloads Sub Add(ByVal oItem As StoredProc)
           'add a new object
           List.Add(oItem)
       End Sub

       ''' <summary>
       ''' Removes an item from myself based on it's index
       ''' </summary>
       ''' <param name="Index">The index of the item to remove</param>
       ''' <remarks>
       ''' </remarks>
       Public Overloads Sub Remove(ByVal Index As Integer)
           'check to see if the index passed in is within the range of the list
           If Index >= 0 AndAlso Index < List.Count Then
               'the index is within range
               'go ahead and remove the object from the collection
               List.RemoveAt(Index)
           Else
               'the index is out of range
               'throw an exception informing the programmer
               Throw (New Exception("Invalid Index"))
           End If
       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Find a StoredProc by it's ID
       ''' </summary>
       ''' <param name="pID">The ID of the StoredProc</param>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Function FindByID(ByVal pID As String) As StoredProc
           Dim oStoredProc As StoredProc
           For Each oStoredProc In List
               ' Case-insensitive match that returns the first hit, or Nothing when none is
               ' found. pID must not be Nothing.
               If oStoredProc.ID.ToUpper = pID.ToUpper Then
                   Return oStoredProc
               End If
           Next
           Return Nothing
       End Function


       ''' <summary>
       ''' Returns a storedproc with the name that has been passed in.  if no storedproc is found, returns nothing.
       ''' </summary>
       ''' <param name="pName">the name of the storedproc.</param>
       ''' <returns>Returns a storedproc with the name that has been passed in.  if no storedproc is found, returns nothing.</returns>
       ''' <remarks>
       ''' </remarks>
       Public Function FindByName(ByVal pName As String) As StoredProc
           Dim oStoredProc As StoredProc
           For Each oStoredProc In List
               ' Names are compared without regard to case. pName must not be Nothing.
               If oStoredProc.Name.ToUpper = pName.ToUpper Then
                   Return oStoredProc
               End If
           Next
           Return Nothing
       End Function


       ''' <summary>
       ''' Load the Stored Procedures from an XML node
       ''' </summary>
       ''' <param name="oNode">the XmlNode that contains the storedproc information</param>
       ''' <remarks>
       ''' </remarks>
       Public Sub LoadXML(ByVal oNode As System.Xml.XmlNode, ByVal TokenFile As String)
           ' One highlighter built from TokenFile serves every procedure loaded by this call.
           Dim oHighLighter As New HighLighter(TokenFile)
           Dim oXMLNode As System.Xml.XmlNode
           Dim oStoredProc As StoredProc
           ' The path is relative to oNode, so the caller passes the parent of the <procedures>
           ' element.
           For Each oXMLNode In oNode.SelectNodes("procedures/storedProcedure")
               ' Only the name and script elements are checked. The owner and createDate elements
               ' are read without a check, so each <storedProcedure> entry must contain them.
               If Not oXMLNode.SelectSingleNode("name") Is Nothing Then
                   If Not oXMLNode.SelectSingleNode("script") Is Nothing Then
                       ' The procedure gets a new GUID, an empty parameter collection and the
                       ' UnKnown type. The saved <id> is not read.
                       oStoredProc = New StoredProc(oHighLighter, oXMLNode.SelectSingleNode("name").InnerText, oXMLNode.SelectSingleNode("script").InnerText, New ParametersCollection)
                       oStoredProc.Owner = oXMLNode.SelectSingleNode("owner").InnerText
                       oStoredProc.CreateDate = oXMLNode.SelectSingleNode("createDate").InnerText
                       ' Parameters are read from this procedure's own node. The False flag
                       ' matches the one GetXML passes when writing them.
                       oStoredProc.Parameters.LoadXML(oXMLNode, False, oStoredProc.Name)
                       ' The procedure is added only after its owner, date and parameters are
                       ' read, so one that fails partway through is never added.
                       Me.Add(oStoredProc)
                   End If
               End If
           Next

       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Set the description of a stored procedure
       ''' </summary>
       ''' <param name="pName">Name of the stored procedure</param>
       ''' <param name="pDescription">Description of the stored procedure</param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)
           Dim oStoredProc As StoredProc
           For Each oStoredProc In Me.List
               ' Exact, case-sensitive comparison, unlike FindByName. Every procedure with that
               ' name is updated, and an unknown name changes nothing.
               If oStoredProc.Name = pName Then
                   oStoredProc.Description = pDescription
               End If
           Next
       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' REM manages:   Get a StoredProc object based on an integer index
       ''' </summary>
       ''' <param name="Index">Index (int) of object</param>
       ''' <value></value>
       ''' <returns>Requested StoredProc object</returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Default Public Property Item(ByVal Index As Integer) As StoredProc
           Get
               'check to see if the index passed in is within the range of the list
               If Index >= 0 AndAlso Index < List.Count Then
                   'the index is within range
                   'return the object specified by the key passed in
                   Return CType(List(Index), StoredProc)
               Else
                   'the index is out of range
                   'throw an exception informing the programmer
                   Throw (New Exception("Invalid Index"))
               End If
           End Get
           Set(ByVal Value As StoredProc)
               'check to see if the index passed in is within the range of the list
               If Index >= 0 AndAlso Index < List.Count Then
                   'the index is within range
                   'go ahead and update the object
                   List(Index) = Value
               Else
                   'the index is out of range
                   'throw an exception informing the programmer
                   Throw (New Exception("Invalid Index"))
               End If
           End Set
       End Property
#End Region

       Public Function Clone() As StoredProcCollection
           ' Each procedure is copied through StoredProc.Clone, so IDs and order are kept and
           ' parameters are cloned.
           Dim oNewStoredProcCollection As New StoredProcCollection
           Dim oStoredProc As StoredProc
           For Each oStoredProc In Me.List
               oNewStoredProcCollection.Add(oStoredProc.Clone)
           Next
           Return oNewStoredProcCollection
       End Function
   End Class
