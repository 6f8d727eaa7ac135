Imports ServersDLL.DBAccess
Imports ServersDLL.DataSource

''' -----------------------------------------------------------------------------
''' Project	 : ServersDLL
''' Class	 : Table
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class encapsulates all the data for a table in our Database
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class Table
	Inherits BaseTable
       ''' <summary>
       ''' Holds one table of the model: its fields, script and saved metadata. The base class
       ''' holds the name, the SQL name, the generate flags and the attached code objects. The
       ''' table is built from a project XML node in LoadXML and written back by GetXML.
       ''' </summary>
       Private m_oFields As New FieldCollection
       Private m_sID As String
       Private m_sDescription As String
       Private m_sOwner As String
       Private m_sCreateDate As String
       Private m_sScript As String
       Private m_sDisplayScript As String

       Private m_oHighLighter As HighLighter
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Create a new table
	''' </summary>
	''' <param name="pHighlighter">Actual Highlighter Object</param>
	''' <param name="pName">Name of the table</param>
	''' <param name="pFields">Collection of fields to add to the table</param>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Sub New(ByVal pHighlighter As HighLighter, ByVal pName As String, ByVal pFields As FieldCollection)
		MyBase.mName = pName
		Me.m_oFields = pFields
           ' Every new table gets a fresh GUID here. Clone and any caller that sets ID overwrite
           ' it afterwards.
           Me.m_sID = Guid.NewGuid.ToString
           ' The constructors keep the highlighter but do not highlight anything, so
           ' DisplayScript stays Nothing until Script is first assigned. The Script setter calls
           ' this highlighter on every assignment, so it must not be Nothing by then.
           m_oHighLighter = pHighlighter
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Create a new table
	''' </summary>
	''' <param name="pHighlighter">Actual Highlighter Object</param>
	''' <param name="pName">Name of the table</param>
	''' <param name="pFields">Collection of fields to add to the table</param>
	''' <param name="pDescription">Description to add to the table</param>
	''' <remarks>
	''' </remarks>
       ''' -----------------------------------------------------------------------------
	Public Sub New(ByVal pHighlighter As HighLighter, ByVal pName As String, ByVal pFields As FieldCollection, ByVal pDescription As String)
		MyBase.mName = pName
		Me.m_oFields = pFields
           Me.m_sID = Guid.NewGuid.ToString
           ' The description is only set here or through the Description property. LoadXML never
           ' reads one, and SetDescription on the collection fills it in later.
           Me.m_sDescription = pDescription
           m_oHighLighter = pHighlighter
       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Create a new table
       ''' </summary>
       ''' <param name="pHighlighter">Actual Highlighter Object</param>
       ''' <param name="pName">Name of the table</param>
       ''' <param name="pFields">Collection of fields to add to the table</param>
       ''' <param name="pDescription">Description to add to the table</param>
       ''' <param name="pProcs">Stored Procedures</param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Sub New(ByVal pHighlighter As HighLighter, ByVal pName As String, ByVal pFields As FieldCollection, ByVal pDescription As String, ByVal pProcs As StoredProcCollection)
           MyBase.mName = pName
           Me.m_oFields = pFields
           Me.m_sID = Guid.NewGuid.ToString
           Me.m_sDescription = pDescription
           ' This overload alone fills the base stored procedure collection. With the other
           ' constructors it keeps whatever the base class starts with.
           MyBase.mStoredProcs = pProcs
           m_oHighLighter = pHighlighter
       End Sub

#Region " Accessors "
#Region " Properties "
       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The user that owns the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The user that owns the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Owner() As String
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
       <System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The date that the selected item was created"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property CreateDate() As String
           Get
               Return Me.m_sCreateDate
           End Get
           Set(ByVal Value As String)
               Me.m_sCreateDate = Value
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
       <System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The ID of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property ID() As String
           Get
               Return Me.m_sID
           End Get
           Set(ByVal Value As String)
               Me.m_sID = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The fields belonging to the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The fields belonging to the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public ReadOnly Property Fields() As FieldCollection
           Get
               Return Me.m_oFields
           End Get
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The description of the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The description of the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Description() As String
           Get
               Return Me.m_sDescription
           End Get
           Set(ByVal Value As String)
               Me.m_sDescription = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The script for the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The script for the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public Property Script() As String
           Get
               Return Me.m_sScript
           End Get
           Set(ByVal Value As String)
               ' The highlighted text is built before the raw script is stored. If
               ' HighlightScript throws, Script and DisplayScript both keep their previous values
               ' and stay in step.
               Me.m_sDisplayScript = m_oHighLighter.HighlightScript(Value)
               Me.m_sScript = Value
           End Set
       End Property

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' The display script for the selected item
       ''' </summary>
       ''' <value></value>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       <System.ComponentModel.BrowsableAttribute(False), System.ComponentModel.CategoryAttribute("Table Properties"), System.ComponentModel.BindableAttribute(False), System.ComponentModel.DefaultValueAttribute(""), System.ComponentModel.DescriptionAttribute("The display script for the selected item"), System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.DesignOnlyAttribute(False)> Public ReadOnly Property DisplayScript() As String
           Get
               Return Me.m_sDisplayScript
           End Get
       End Property
#End Region
#End Region

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Get the XML needed to create a table
	''' </summary>
	''' <returns></returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Function GetXML() As String
		' Writes one <table> element, indented by one tab, with CR LF after every line. The
		' description and the GenerateName flag are not written, so a reload does not restore
		' them from this XML.
		Dim sReturn As String = "" & ControlChars.Tab & "<table>" & chr(13) & Chr(10)
		sReturn &= ControlChars.Tab & ControlChars.Tab & "<name>" & System.Security.SecurityElement.Escape(MyBase.mName) & "</name>" & Chr(13) & Chr(10)
           ' The script goes inside CDATA so SQL characters such as < and & need no escaping.
           ' LoadXML reads it back through InnerText, which returns the CDATA content as plain
           ' text.
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<script><![CDATA[" & Replace(Me.m_sScript, "]]>", "]]]]><![CDATA[>") & "]]></script>" & Chr(13) & Chr(10)
           ' The ID is written out, but TableCollection.LoadXML does not read it back. A reloaded
           ' table keeps the new GUID from its constructor.
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<id>" & Me.m_sID & "</id>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<createDate>" & Me.m_sCreateDate & "</createDate>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<owner>" & System.Security.SecurityElement.Escape(Me.m_sOwner) & "</owner>" & Chr(13) & Chr(10)
           ' Boolean.ToString gives "True" or "False". LoadXML turns these back with
           ' CType(String, Boolean), so these four elements must keep that form.
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<generateSelectProcedure>" & MyBase.mGenerateSelect.ToString & "</generateSelectProcedure>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<generateInsertProcedure>" & MyBase.mGenerateInsert.ToString & "</generateInsertProcedure>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<generateUpdateProcedure>" & MyBase.mGenerateUpdate.ToString & "</generateUpdateProcedure>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<generateDeleteProcedure>" & MyBase.mGenerateDelete.ToString & "</generateDeleteProcedure>" & Chr(13) & Chr(10)
           ' Holds the SQL table name, which can differ from the display name in <name>. LoadXML
           ' restores it through the SQLName property.
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<sqlName>" & System.Security.SecurityElement.Escape(MyBase.mSQLName) & "</sqlName>" & Chr(13) & Chr(10)
           sReturn &= ControlChars.Tab & ControlChars.Tab & "<fields>" & Chr(13) & Chr(10)

           ' Each field writes its own lines, which are nested inside the <fields> element opened
           ' just above. Fields.LoadXML reads them back from the table node.
           Dim oField As Field
           For Each oField In m_oFields
               sReturn &= oField.GetXML()
           Next
           sReturn &= ControlChars.Tab & ControlChars.Tab & "</fields>" & Chr(13) & Chr(10)

		sReturn &= ControlChars.Tab & "</table>" & chr(13) & Chr(10)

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
       Public Function Clone() As Table
           ' The constructor hands the clone a new GUID, which is replaced a few lines down. The
           ' clone also reuses this table's highlighter.
           Dim oTable As New Table(Me.m_oHighLighter, mName, m_oFields.Clone, m_sDescription, mStoredProcs)
           ' Going through the Script property rather than the field makes the clone recompute
           ' its own DisplayScript from the same text.
           oTable.Script = Me.m_sScript
           oTable.Owner = Me.m_sOwner
           ' Copying the ID means FindByID finds the copy in a cloned collection under the same
           ' key as the original.
           oTable.ID = Me.m_sID
           oTable.GenerateUpdateProcedure = Me.mGenerateUpdate
           oTable.GenerateSelectProcedure = Me.mGenerateSelect
           oTable.GenerateName = Me.mGenerateName
           oTable.GenerateInsertProcedure = Me.mGenerateInsert
           oTable.GenerateDeleteProcedure = Me.mGenerateDelete
           oTable.CreateDate = Me.m_sCreateDate
           ' Only the members listed here and the optional objects below are carried over.
           ' Anything else on the base class starts fresh on the clone.
           oTable.SQLName = Me.mSQLName

           ' Each optional object is copied only when it is set, so a member that is Nothing here
           ' stays unset on the clone.
           If Not Me.mDataAccessObject Is Nothing Then
               oTable.DataAccesObject = Me.mDataAccessObject.Clone
           End If

           If Not Me.mDataObject Is Nothing Then
               oTable.DataObject = Me.mDataObject.Clone
           End If
           If Not mFaciaObject Is Nothing Then
               oTable.FaciaObject = Me.mFaciaObject.Clone
           End If
           If Not MyBase.mFindUIObject Is Nothing Then
               oTable.FindUserInterfaceObject = Me.mFindUIObject.Clone
           End If
           ' The stored procedures are cloned one by one through StoredProcCollection.Clone. This
           ' replaces the collection the constructor received.
           If Not MyBase.mStoredProcs Is Nothing Then
               oTable.StoredProcs = Me.mStoredProcs.Clone
           End If
           If Not Me.mUIObject Is Nothing Then
               oTable.UserInterfaceObject = Me.mUIObject.Clone
           End If
           If Not mFindUICodeBehind Is Nothing Then
               oTable.FindUICodeBehind = mFindUICodeBehind
           End If
           If Not mUICodeBehind Is Nothing Then
               oTable.UICodeBehind = mUICodeBehind
           End If
           If Not mWebServiceReference Is Nothing Then
               oTable.WebServiceReference = mWebServiceReference.Clone
           End If
           If Not mWebServices Is Nothing Then
               oTable.WebServices = mWebServices.Clone
           End If
           If Not mMobileCode Is Nothing Then
               oTable.MobileCode = mMobileCode.Clone
           End If
           Return oTable
       End Function

       ''' <summary>
       ''' Builds a small HTML page. It has a header row holding the table name, then one row for
       ''' each field with that field's name.
       ''' </summary>
       Private Function GetHTML() As String
           Dim strReturn As String = "<HTML>" & Chr(13) & Chr(10)

           strReturn &= ControlChars.Tab & "<BODY>" & Chr(13) & Chr(10)
           strReturn &= ControlChars.Tab & ControlChars.Tab & "<Table border=1>" & Chr(13) & Chr(10)
           strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "<TR><TD Colspan=2 bgcolor=""#8080FF"">" & MyBase.mName & "<TD></TR>" & Chr(13) & Chr(10)
           strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "<TR>" & Chr(13) & Chr(10)
           strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "<TD>Field Name</TD>" & Chr(13) & Chr(10)
           strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "</TR>" & Chr(13) & Chr(10)
           Dim oField As Field
           For Each oField In m_oFields
               strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "<TR>" & Chr(13) & Chr(10)
               strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "<TD>" & oField.Name & "</TD>" & Chr(13) & Chr(10)
               strReturn &= ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "</TR>" & Chr(13) & Chr(10)
           Next
           strReturn &= ControlChars.Tab & ControlChars.Tab & "</Table>" & Chr(13) & Chr(10)
           strReturn &= ControlChars.Tab & "</BODY>" & Chr(13) & Chr(10)
           strReturn &= "</HTML>" & Chr(13) & Chr(10)

           Return strReturn
       End Function
   End Class

   '-----------------------------------------------------------------------------
   ''' Project	 : ServersDLL
   ''' Class	 : TableCollection
   ''' 
   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' This class represents a collection of Tables
   ''' </summary>
   ''' <remarks>
   ''' </remarks>
   ''' -----------------------------------------------------------------------------
   Public Class TableCollection
       Inherits System.Collections.CollectionBase

#Region " Accessors "
       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' REM manages:   Add objects to the table collection
       ''' </summary>
       ''' <param name="oItem">New object to add<regcell></regcell></param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Overloads Sub Add(ByVal oItem As Table)
           'add a new object
           List.Add(oItem)
       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' REM manages:   Remove a Table object
       ''' </summary>
       ''' <param name="Index">Key (int) of object to rmove from collection</param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Overloads Sub Remove(ByVal Index As Integer)
           'check to see if the index passed in is less than the count
           If Index < List.Count Then
               'the index is less than the count
               'go ahead and remove the object from the collection
               List.RemoveAt(Index)
           Else
               'the index is greater than or equal to the count
               'throw an exception informing the programmer
               Throw (New Exception("Invalid Index"))
           End If
       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Find a Table by it's ID
       ''' </summary>
       ''' <param name="pID">The ID of the Table</param>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Function FindByID(ByVal pID As String) As Table
           ' The match ignores case because both sides go through ToUpper. pID must not be
           ' Nothing, and when several tables share an ID the first one in list order is
           ' returned. Nothing is returned when no table matches.
           Dim oTable As Table
           For Each oTable In List
               If oTable.ID.ToUpper = pID.ToUpper Then
                   Return oTable
               End If
           Next
           Return Nothing
       End Function


       ''' <summary>
       ''' Find a table by it's name
       ''' </summary>
       ''' <param name="pName">The name of the table</param>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Function FindByName(ByVal pName As String) As Table
           Dim oTable As Table
           ' Matches names without regard to case and returns the first hit. SetDescription, by
           ' contrast, compares names exactly.
           For Each oTable In MyBase.List
               If oTable.Name.ToUpper = pName.ToUpper Then
                   Return oTable
               End If
           Next
           Return Nothing
       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Loads the tables from the application's XML file
       ''' </summary>
       ''' <param name="oNode">Node containing the objects</param>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Sub LoadXML(ByVal oNode As System.Xml.XmlNode, ByVal TokenFile As String)
           ' A single highlighter, built from TokenFile, is shared by every table loaded in this
           ' call.
           Dim oHighligher As New HighLighter(TokenFile)
           Dim oXMLNode As System.Xml.XmlNode
           ' The path is relative to oNode, so the caller passes the parent of the <tables>
           ' element.
           For Each oXMLNode In oNode.SelectNodes("tables/table")
               ' A table without a name, owner or createDate element is skipped silently and not
               ' added.
               If Not oXMLNode.SelectSingleNode("name") Is Nothing Then
                   If Not oXMLNode.SelectSingleNode("owner") Is Nothing Then
                       If Not oXMLNode.SelectSingleNode("createDate") Is Nothing Then
                           If Not oXMLNode.SelectSingleNode("script") Is Nothing Then
                               If Not oXMLNode.SelectSingleNode("sqlName") Is Nothing Then
                                   ' The table starts with an empty field collection and a new
                                   ' GUID. The <id> element and any description are not read.
                                   Dim oTable As New Table(oHighligher, oXMLNode.SelectSingleNode("name").InnerText, New FieldCollection)
                                   oTable.Owner = oXMLNode.SelectSingleNode("owner").InnerText
                                   oTable.CreateDate = oXMLNode.SelectSingleNode("createDate").InnerText
                                   ' Assigning through the Script property also fills
                                   ' DisplayScript, using the shared highlighter.
                                   oTable.Script = oXMLNode.SelectSingleNode("script").InnerText
                                   oTable.SQLName = oXMLNode.SelectSingleNode("sqlName").InnerText

                                   ' All four generate elements must exist and hold text that
                                   ' CType can turn into a Boolean. If one fails, the exception
                                   ' ends the load, and tables already added stay in the
                                   ' collection.
                                   oTable.GenerateSelectProcedure = CType(oXMLNode.SelectSingleNode("generateSelectProcedure").InnerText, Boolean)
                                   oTable.GenerateInsertProcedure = CType(oXMLNode.SelectSingleNode("generateInsertProcedure").InnerText, Boolean)
                                   oTable.GenerateUpdateProcedure = CType(oXMLNode.SelectSingleNode("generateUpdateProcedure").InnerText, Boolean)
                                   oTable.GenerateDeleteProcedure = CType(oXMLNode.SelectSingleNode("generateDeleteProcedure").InnerText, Boolean)
                                   ' Fields are read from this table's own node, and the table
                                   ' name is passed along with it.
                                   oTable.Fields.LoadXML(oXMLNode, oTable.Name)

                                   ' The table is added after all its values and fields are set,
                                   ' so a table that fails partway through is never added.
                                   Me.Add(oTable)
                               End If
                           End If
                       End If
                   End If
               End If
           Next
       End Sub

       Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)
           Dim oTable As Table
           For Each oTable In Me.List
               ' Unlike FindByName, this comparison is exact and case-sensitive. Every table with
               ' that name gets the description, and an unknown name changes nothing.
               If oTable.Name = pName Then
                   oTable.Description = pDescription
               End If
           Next
       End Sub

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' REM manages:   Get a Table object based on an integer index
       ''' </summary>
       ''' <param name="Index">Index (int) of object</param>
       ''' <value></value>
       ''' <returns>Requested Table object</returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Default Public ReadOnly Property Item(ByVal Index As Integer) As Table
           Get
               'check to see if the index passed in is less than the count
               If Index < List.Count Then
                   'the index is less than the count
                   'return the object specified by the key passed in
                   Return CType(List(Index), Table)
               Else
                   'the index is greater than or equal to the count
                   'throw an exception informing the programmer
                   Throw (New Exception("Invalid Index"))
               End If
           End Get
       End Property
#End Region

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Allows a copy of the tablecollection to be passed around
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Function Clone() As TableCollection
           ' Each table is copied through Table.Clone, so the new collection holds separate Table
           ' objects that keep the same IDs and order.
           Dim oNewTableCollection As New TableCollection
           Dim oTable As Table
           For Each oTable In Me.List
               oNewTableCollection.Add(oTable.Clone)
           Next
           Return oNewTableCollection
       End Function
   End Class
