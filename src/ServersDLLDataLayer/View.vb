''' <summary>
''' Models a database view as a BaseTable subclass. It holds the view's SQL script, a
''' syntax-highlighted copy, a FieldCollection of its fields, and metadata shown in a property grid.
''' The constructors differ only in whether a description and a field collection are given; each
''' assigns a new GUID and highlights the script through the supplied HighLighter, which is kept so
''' that Script changes refresh DisplayScript. Unlike StoredFunction, a view leaves all four
''' generation flags to BaseTable and saves them in GetXML, which ViewCollection.LoadXML reads back.
''' Clone produces a copy with the same ID and cloned fields.
''' </summary>
Public Class View
    Inherits BaseTable
    Private mstrScript As String
    Private mstrID As String
    Private mstrDescription As String
    Private mstrCreateDate As String
    Private mstrOwner As String
    ''' <summary>
    ''' Starts empty; only the third constructor, the Fields setter and ViewCollection.LoadXML
    ''' replace it.
    ''' </summary>
    Private mFields As FieldCollection = New FieldCollection()
    ''' <summary>
    ''' Always holds the HighLighter output for the current script; the Script setter keeps the two
    ''' in step.
    ''' </summary>
    Private mstrDisplayScript As String
    ''' <summary>
    ''' Kept for the setters that highlight again; every constructor calls it, so it must not be
    ''' Nothing.
    ''' </summary>
    Private oHighLighter As HighLighter

    'Constructors
    Public Sub New(ByVal pHighLighter As HighLighter, ByVal pName As String, ByVal pScript As String)
        MyBase.New()
        MyBase.mName = pName
        mstrScript = pScript
        ' A new GUID is made for each instance; Clone overwrites it through ID.
        mstrID = System.Guid.NewGuid.ToString
        oHighLighter = pHighLighter
        mstrDisplayScript = pHighLighter.HighlightScript(pScript)
    End Sub

    Public Sub New(ByVal pHighLighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pDescription As String)
        MyBase.New()
        MyBase.mName = pName
        mstrScript = pScript
        mstrID = System.Guid.NewGuid.ToString
        mstrDescription = pDescription
        oHighLighter = pHighLighter
        mstrDisplayScript = pHighLighter.HighlightScript(pScript)
    End Sub


    ''' <summary>
    ''' The full constructor, used by Clone to pass the description and a cloned field collection.
    ''' </summary>
    Public Sub New(ByVal pHighLighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pDescription As String, ByVal pFields As FieldCollection)
        MyBase.New()
        MyBase.mName = pName
        mstrScript = pScript
        mstrID = System.Guid.NewGuid.ToString
        mstrDescription = pDescription
        mFields = pFields
        oHighLighter = pHighLighter
        mstrDisplayScript = pHighLighter.HighlightScript(pScript)
    End Sub

    'Properties
#Region " Properties "
    ''' <summary>
    ''' Settable, unlike StoredFunction's parameter collections, so the whole collection can be
    ''' swapped; ViewCollection.LoadXML does this before loading fields.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The fields belonging to the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public Property Fields() As FieldCollection
        Get
            Return mFields
        End Get
        Set(ByVal Value As FieldCollection)
            mFields = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text exactly as set or loaded, with no date parsing.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The date that the selected item was created"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(True), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
   Public Property CreateDate() As String
        Get
            Return mstrCreateDate
        End Get
        Set(ByVal Value As String)
            mstrCreateDate = Value
        End Set
    End Property

    ''' <summary>
    ''' ReadOnlyAttribute only affects the property grid; LoadXML and Clone still assign through the
    ''' setter.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The user that owns the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(True), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
   Public Property Owner() As String
        Get
            Return mstrOwner
        End Get
        Set(ByVal Value As String)
            mstrOwner = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; it is filled through a constructor or ViewCollection.SetDescription,
    ''' and GetXML does not save it.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The description of the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
  Public Property Description() As String
        Get
            Return mstrDescription
        End Get
        Set(ByVal Value As String)
            mstrDescription = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The ID of the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public Property ID() As String
        Get
            Return mstrID
        End Get
        Set(ByVal Value As String)
            mstrID = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the script also highlights it again, so DisplayScript stays in step.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The script of the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
   Public Property Script() As String
        Get
            Return mstrScript
        End Get
        Set(ByVal Value As String)
            mstrScript = Value
            mstrDisplayScript = oHighLighter.HighlightScript(Value)
        End Set
    End Property

    ''' <summary>
    ''' Stores the highlighted form of Value, not Value itself.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("View Properties"), _
     System.ComponentModel.DescriptionAttribute("The highlighted display script for the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
   Public Property DisplayScript() As String
        Get
            Return mstrDisplayScript
        End Get
        Set(ByVal Value As String)
            mstrDisplayScript = oHighLighter.HighlightScript(Value)
        End Set
    End Property

#End Region

    'Methods
#Region " Methods "
    ''' <summary>
    ''' Produces a view element meant to sit under a views element, which is the path
    ''' ViewCollection.LoadXML selects.
    ''' </summary>
    Public Function GetXML() As String
        Dim strXML As String
        Dim oField As Field
        strXML = "	<view>" & vbCrLf
        strXML = strXML & "		<name>" & System.Security.SecurityElement.Escape(mName) & "</name>" & vbCrLf
        ' Splits any "]]>" across two CDATA sections in the same way as StoredFunction.GetXML, so
        ' such a script reads back intact.
        strXML = strXML & "		<script><![CDATA[" & Replace(mstrScript, "]]>", "]]]]><![CDATA[>") & "]]></script>" & vbCrLf
        ' ViewCollection.LoadXML does not read id, so a reloaded view gets a new GUID.
        strXML = strXML & "		<id>" & mstrID & "</id>" & vbCrLf
        strXML = strXML & "		<createDate>" & mstrCreateDate & "</createDate>" & vbCrLf
        strXML = strXML & "		<owner>" & System.Security.SecurityElement.Escape(mstrOwner) & "</owner>" & vbCrLf
        ' All four flags are written as "True" or "False" for CBool to parse on load.
        strXML = strXML & "		<generateSelectProcedure>" & mGenerateSelect.ToString() & "</generateSelectProcedure>" & vbCrLf
        strXML = strXML & "		<generateInsertProcedure>" & mGenerateInsert.ToString() & "</generateInsertProcedure>" & vbCrLf
        strXML = strXML & "		<generateUpdateProcedure>" & mGenerateUpdate.ToString() & "</generateUpdateProcedure>" & vbCrLf
        strXML = strXML & "		<generateDeleteProcedure>" & mGenerateDelete.ToString() & "</generateDeleteProcedure>" & vbCrLf
        strXML = strXML & "		<sqlName>" & System.Security.SecurityElement.Escape(MyBase.mSQLName) & "</sqlName>" & vbCrLf

        'loop through contained collections
        strXML = strXML & "		<fields>" & vbCrLf
        ' Each Field appends its own XML; FieldCollection.LoadXML later reads these back from the
        ' view node.
        Dim i As IEnumerator
        i = mFields.GetEnumerator()
        While i.MoveNext()
            oField = CType(i.Current, Field)
            strXML = strXML & oField.GetXML()
        End While
        strXML = strXML & "		</fields>" & vbCrLf

        strXML = strXML & "	</view>" & vbCrLf
        Return strXML
    End Function

    ''' <summary>
    ''' Clones the field collection and passes the description through the constructor, then copies
    ''' the remaining state.
    ''' </summary>
    Public Function Clone() As View
        Dim oView As View
        oView = New View(oHighLighter, mName, mstrScript, mstrDescription, mFields.Clone())
        ' The reference is set first and replaced by a clone further down when it is not Nothing;
        ' when it is Nothing, the copy also keeps Nothing.
        oView.StoredProcs = mStoredProcs
        oView.Owner = mstrOwner
        ' Overwrites the constructor's GUID so the copy keeps the original ID.
        oView.ID = mstrID
        oView.GenerateUpdateProcedure = mGenerateUpdate
        oView.GenerateSelectProcedure = mGenerateSelect
        oView.GenerateName = mGenerateName
        oView.GenerateInsertProcedure = mGenerateInsert
        oView.GenerateDeleteProcedure = mGenerateDelete
        oView.CreateDate = mstrCreateDate
        ' Set through the property because no View constructor takes a SQL name.
        oView.SQLName = MyBase.mSQLName
        ' Generation objects are cloned only when present. The code-behind values and MobileCode
        ' are assigned directly without Clone.
        If Not mDataAccessObject Is Nothing Then
            oView.DataAccesObject = mDataAccessObject.Clone()
        End If
        If Not mDataObject Is Nothing Then
            oView.DataObject = mDataObject.Clone()
        End If
        If Not mFaciaObject Is Nothing Then
            oView.FaciaObject = mFaciaObject.Clone()
        End If
        If Not mFindUIObject Is Nothing Then
            oView.FindUserInterfaceObject = mFindUIObject.Clone()
        End If
        If Not mStoredProcs Is Nothing Then
            oView.StoredProcs = mStoredProcs.Clone()
        End If
        If Not mUIObject Is Nothing Then
            oView.UserInterfaceObject = mUIObject.Clone()
        End If
        If Not mFindUICodeBehind Is Nothing Then
            oView.FindUICodeBehind = mFindUICodeBehind
        End If
        If Not mUICodeBehind Is Nothing Then
            oView.UICodeBehind = mUICodeBehind
        End If
        If Not mWebServices Is Nothing Then
            oView.WebServices = mWebServices.Clone()
        End If
        If Not mWebServiceReference Is Nothing Then
            oView.WebServiceReference = mWebServiceReference.Clone()
        End If
        If Not mMobileCode Is Nothing Then
            oView.MobileCode = mMobileCode
        End If

        Return oView
    End Function
#End Region

End Class
