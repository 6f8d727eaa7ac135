''' <summary>
''' Models a database stored function as a BaseTable subclass. It holds the raw SQL script, a
''' syntax-highlighted copy of that script, separate input and return parameter collections, and
''' metadata shown in a property grid. Both constructors turn off insert, update and delete
''' generation and render the display script through the supplied HighLighter. That HighLighter is
''' kept so that later script changes are highlighted again. GetXML writes the function as a
''' storedFunction element that StoredFunctionCollection.LoadXML reads back. Clone builds a copy
''' that keeps the same ID while cloning the parameters and the attached generation objects.
''' </summary>
Public Class StoredFunction
    Inherits BaseTable
    ''' <summary>
    ''' Numeric ID given at construction and exposed read-only through FunctionID; GetXML does not
    ''' write it, and StoredFunctionCollection.LoadXML passes 0.
    ''' </summary>
    Private mFunctionID As Long
    Private mstrScript As String
    ''' <summary>
    ''' Both constructors overwrite these initial empty collections with their arguments.
    ''' </summary>
    Private mParameters As ParametersCollection = New ParametersCollection()
    Private mReturnParameters As ParametersCollection = New ParametersCollection()
    ''' <summary>
    ''' A new GUID string is made for each instance; Clone and callers can replace it through ID,
    ''' and the collection's FindByID compares it case-insensitively.
    ''' </summary>
    Private mstrID As String
    Private mstrDescription As String
    Private mstrCreateDate As String
    Private mstrOwner As String
    ''' <summary>
    ''' Always holds the HighLighter output for the current script; the Script setter keeps the two
    ''' in step.
    ''' </summary>
    Private mstrDisplayScript As String
    ''' <summary>
    ''' Kept so that the Script and DisplayScript setters can highlight again; each constructor
    ''' calls it, so it must not be Nothing.
    ''' </summary>
    Private oHighLighter As HighLighter

    'Constructors
    Public Sub New(ByVal pHighLighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pParameters As ParametersCollection, ByVal pID As Long, ByVal pReturnParameters As ParametersCollection, ByVal SQLName As String)
        MyBase.New()
        MyBase.mName = pName
        mstrScript = pScript
        mFunctionID = pID
        mParameters = pParameters
        mReturnParameters = pReturnParameters
        mstrID = System.Guid.NewGuid.ToString
        mstrDisplayScript = pHighLighter.HighlightScript(pScript)
        oHighLighter = pHighLighter
        MyBase.mSQLName = SQLName
        ' Functions start with no insert, update or delete generation; the select flag is left as
        ' BaseTable sets it, and it is the only flag GetXML saves.
        mGenerateInsert = False
        mGenerateDelete = False
        mGenerateUpdate = False
    End Sub

    Public Sub New(ByVal pHighLighter As HighLighter, ByVal pName As String, ByVal pScript As String, ByVal pParameters As ParametersCollection, ByVal pID As Long, ByVal pReturnParameters As ParametersCollection, ByVal pDescription As String, ByVal SQLName As String)
        MyBase.New()
        MyBase.mName = pName
        mstrScript = pScript
        mFunctionID = pID
        mParameters = pParameters
        mReturnParameters = pReturnParameters
        mstrID = System.Guid.NewGuid.ToString
        ' Identical to the first constructor except that the description is stored; Clone uses the
        ' first constructor.
        mstrDescription = pDescription
        oHighLighter = pHighLighter
        mstrDisplayScript = pHighLighter.HighlightScript(pScript)
        MyBase.mSQLName = SQLName
        mGenerateInsert = False
        mGenerateDelete = False
        mGenerateUpdate = False
    End Sub

    'Properties
#Region " Properties "
    ''' <summary>
    ''' ReadOnlyAttribute only makes the property grid read-only; code still assigns through the
    ''' setter, as LoadXML and Clone do.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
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
    ''' Kept as text exactly as set or loaded, with no date parsing, and written to XML unchanged.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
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
    ''' Hidden from the property grid; StoredFunctionCollection.SetDescription fills it by name, and
    ''' GetXML does not save it.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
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

    ''' <summary>
    ''' Setting the script also highlights it again, so DisplayScript never lags behind the raw
    ''' text.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
     System.ComponentModel.DescriptionAttribute("The script for the selected item"), _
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
    ''' Read-only reference; callers fill it by calling LoadXML on the returned collection, as
    ''' StoredFunctionCollection.LoadXML does.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
     System.ComponentModel.DescriptionAttribute("The parameters belonging to the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public ReadOnly Property Parameters() As ParametersCollection
        Get
            Return mParameters
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
     System.ComponentModel.DescriptionAttribute("The return parameters belonging to the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public ReadOnly Property ReturnParameters() As ParametersCollection
        Get
            Return mReturnParameters
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
     System.ComponentModel.DescriptionAttribute("The function ID of the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(True), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public ReadOnly Property FunctionID() As Long
        Get
            Return mFunctionID
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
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
    ''' The setter stores the highlighted form of Value, not Value itself, so passing text that is
    ''' already highlighted runs HighlightScript over it again.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Stored Function Properties"), _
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

    ''' <summary>
    ''' These three overrides only forward to the BaseTable fields. Because GetXML does not write
    ''' them and the constructor sets them False, they are False again after a save and reload.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Generation Options"), _
     System.ComponentModel.DescriptionAttribute("The script for the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(False), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public Overrides Property GenerateInsertProcedure() As Boolean
        Get
            Return MyBase.mGenerateInsert
        End Get
        Set(ByVal Value As Boolean)
            MyBase.mGenerateInsert = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Generation Options"), _
     System.ComponentModel.DescriptionAttribute("The script for the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(False), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public Overrides Property GenerateUpdateProcedure() As Boolean
        Get
            Return MyBase.mGenerateUpdate
        End Get
        Set(ByVal Value As Boolean)
            MyBase.mGenerateUpdate = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Generation Options"), _
     System.ComponentModel.DescriptionAttribute("The script for the selected item"), _
     System.ComponentModel.ReadOnlyAttribute(False), System.ComponentModel.BrowsableAttribute(False), _
     System.ComponentModel.DefaultValueAttribute(""), _
     System.ComponentModel.BindableAttribute(False), _
     System.ComponentModel.DesignOnlyAttribute(False)> _
    Public Overrides Property GenerateDeleteProcedure() As Boolean
        Get
            Return MyBase.mGenerateDelete
        End Get
        Set(ByVal Value As Boolean)
            MyBase.mGenerateDelete = Value
        End Set
    End Property

#End Region

    'Methods
#Region " Methods "
    Public Function GetXML() As String
        Dim strXML As String
        Dim oParameters As Parameters
        ' Built by string concatenation with tab indentation and CRLF line ends; the element is
        ' meant to sit under a functions element, which is the path LoadXML selects.
        strXML = "	<storedFunction>" & vbCrLf
        ' SecurityElement.Escape turns characters such as <, & and quotes into entities, so names
        ' like "a<b" stay well-formed.
        strXML = strXML & "		<name>" & System.Security.SecurityElement.Escape(mName) & "</name>" & vbCrLf
        ' A literal "]]>" would end the CDATA section early, so it is split across two sections.
        ' Example: the script a]]>b becomes <![CDATA[a]]]]><![CDATA[>b]]>, whose InnerText reads
        ' back as a]]>b.
        strXML = strXML & "		<script><![CDATA[" & Replace(mstrScript, "]]>", "]]]]><![CDATA[>") & "]]></script>" & vbCrLf
        ' StoredFunctionCollection.LoadXML does not read id, so a reloaded function gets a new
        ' GUID.
        strXML = strXML & "		<id>" & mstrID & "</id>" & vbCrLf
        strXML = strXML & "		<createDate>" & mstrCreateDate & "</createDate>" & vbCrLf
        strXML = strXML & "		<owner>" & System.Security.SecurityElement.Escape(mstrOwner) & "</owner>" & vbCrLf
        ' Boolean.ToString yields "True" or "False", which CBool parses on load.
        strXML = strXML & "		<generateSelectProcedure>" & mGenerateSelect.ToString() & "</generateSelectProcedure>" & vbCrLf
        strXML = strXML & "		<sqlName>" & System.Security.SecurityElement.Escape(MyBase.mSQLName) & "</sqlName>" & vbCrLf


        'loop through contained collections
        strXML = strXML & "		<parameters>" & vbCrLf
        ' Input parameters are written first with GetXML(False), then return parameters with
        ' GetXML(True), both inside one parameters element; LoadXML passes the same flags to tell
        ' them apart.
        Dim i As IEnumerator
        Dim j As IEnumerator
        i = mParameters.GetEnumerator()
        While i.MoveNext()
            oParameters = CType(i.Current, Parameters)
            strXML = strXML & oParameters.GetXML(False)
        End While
        j = mReturnParameters.GetEnumerator()
        While j.MoveNext()
            oParameters = CType(j.Current, Parameters)
            strXML = strXML & oParameters.GetXML(True)
        End While
        strXML = strXML & "		</parameters>" & vbCrLf

        strXML = strXML & "	</storedFunction>" & vbCrLf
        Return strXML
    End Function

    ''' <summary>
    ''' The copy is built with the constructor that takes no description, then the remaining state
    ''' is copied onto it.
    ''' </summary>
    Public Function Clone() As StoredFunction
        Dim oStoredFunction As StoredFunction
        ' Both parameter collections are cloned rather than shared with the original.
        oStoredFunction = New StoredFunction(oHighLighter, mName, mstrScript, mParameters.Clone(), mFunctionID, mReturnParameters.Clone(), mSQLName)
        ' StoredProcs is cloned here and again below when it is not Nothing, so the copy ends up
        ' with the second clone.
        oStoredFunction.StoredProcs = mStoredProcs.Clone()
        oStoredFunction.Owner = mstrOwner
        oStoredFunction.GenerateSelectProcedure = mGenerateSelect
        oStoredFunction.GenerateName = mGenerateName
        oStoredFunction.CreateDate = mstrCreateDate
        ' Overwrites the GUID made by the constructor, so the copy and the original share one ID
        ' and FindByID returns whichever comes first.
        oStoredFunction.ID = mstrID
        ' Each attached generation object is cloned only when present. The two code-behind values
        ' and MobileCode are assigned directly without Clone.
        If Not mDataAccessObject Is Nothing Then
            oStoredFunction.DataAccesObject = mDataAccessObject.Clone()
        End If
        If Not mDataObject Is Nothing Then
            oStoredFunction.DataObject = mDataObject.Clone()
        End If
        If Not mFaciaObject Is Nothing Then
            oStoredFunction.FaciaObject = mFaciaObject.Clone()
        End If
        If Not mFindUIObject Is Nothing Then
            oStoredFunction.FindUserInterfaceObject = mFindUIObject.Clone()
        End If
        If Not mStoredProcs Is Nothing Then
            oStoredFunction.StoredProcs = mStoredProcs.Clone()
        End If
        If Not mUIObject Is Nothing Then
            oStoredFunction.UserInterfaceObject = mUIObject.Clone()
        End If
        If Not mFindUICodeBehind Is Nothing Then
            oStoredFunction.FindUICodeBehind = mFindUICodeBehind
        End If
        If Not mUICodeBehind Is Nothing Then
            oStoredFunction.UICodeBehind = mUICodeBehind
        End If
        If Not mWebServices Is Nothing Then
            oStoredFunction.WebServices = mWebServices.Clone()
        End If
        If Not mWebServiceReference Is Nothing Then
            oStoredFunction.WebServiceReference = mWebServiceReference.Clone()
        End If
        If Not mMobileCode Is Nothing Then
            oStoredFunction.MobileCode = mMobileCode
        End If
        Return oStoredFunction
    End Function
#End Region

End Class
