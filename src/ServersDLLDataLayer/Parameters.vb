Option Strict On
Imports System.Xml
Imports System.ComponentModel
Public Class Parameters
	Private mName		As String
	Private mType		As String
	Private mLength		As Long
	Private mIsNullable		As Boolean
	Private mDescription		As String
	Private mUserType		As String
	Private mTable		As String
	Private mSQLName		As String

	''' <summary>
	''' Short form: Description, UserType and Table stay Nothing until set. In GetXML, a Nothing
	''' UserType is concatenated as an empty `&lt;userType&gt;` element.
	''' </summary>
	Public Sub New(ByVal pName As String, ByVal pType As String, ByVal pLength As Long, ByVal pIsNullable As Boolean, ByVal SQLName As String)
		Me.mName = pName
		Me.mType = pType
		Me.mLength = pLength
		Me.mIsNullable = pIsNullable
		Me.mSQLName = SQLName
	End Sub
	''' <summary>
	''' Full form used by Clone and by ParametersCollection.LoadXML. Table is still not set here and
	''' must be assigned separately.
	''' </summary>
	Public Sub New(ByVal pName As String, ByVal pType As String, ByVal pLength As Long, ByVal pIsNullable As Boolean, ByVal pDescription As String, ByVal UserType As String, ByVal SQLName As String)
		Me.mName = pName
		Me.mType = pType
		Me.mLength = pLength
		Me.mIsNullable = pIsNullable
		Me.mDescription = pDescription
		Me.mUserType = UserType
		Me.mSQLName = SQLName
	End Sub


	''' <summary>
	''' Description and Table are the only properties with setters. ReadOnlyAttribute only affects
	''' how a property grid shows them, so code can still assign both.
	''' </summary>
	<ReadOnlyAttribute(True), _
	CategoryAttribute("Field Properties"), _
	DesignOnlyAttribute(False), _
	DefaultValueAttribute(""), _
	BindableAttribute(False), _
	DescriptionAttribute("The description of the selected item"), _
	BrowsableAttribute(False)> _
	Public Property Description() As String
		Get
			Return mDescription
		End Get
		Set(ByVal Value As String)
			mDescription = Value
		End Set
	End Property
	<ReadOnlyAttribute(True), _
CategoryAttribute("Field Properties"), _
DesignOnlyAttribute(False), _
DefaultValueAttribute(""), _
BindableAttribute(False), _
DescriptionAttribute("The name of the selected item"), _
BrowsableAttribute(True)> _
	Public ReadOnly Property Name() As String
		Get
			Return mName
		End Get
	End Property
	<ReadOnlyAttribute(True), _
		CategoryAttribute("Field Properties"), _
		DesignOnlyAttribute(False), _
		DefaultValueAttribute(""), _
		BindableAttribute(False), _
		DescriptionAttribute("The name of the selected item"), _
		BrowsableAttribute(False)> _
		Public ReadOnly Property SQLName() As String
		Get
			Return mSQLName
		End Get
	End Property
	<ReadOnlyAttribute(True), _
	CategoryAttribute("Field Properties"), _
	DesignOnlyAttribute(False), _
	DefaultValueAttribute(""), _
	BindableAttribute(False), _
	DescriptionAttribute("The type of the selected item"), _
	BrowsableAttribute(True)> _
	Public ReadOnly Property Type() As String
		Get
			Return Me.mType
		End Get
	End Property
	<DesignOnlyAttribute(False), _
	DefaultValueAttribute(""), _
	CategoryAttribute("Field Properties"), _
	[ReadOnly](True), _
	BindableAttribute(False), _
	DescriptionAttribute("The user type of the selected item"), _
	BrowsableAttribute(True)> _
	Public ReadOnly Property UserType() As String
		Get
			Return mUserType
		End Get
	End Property
	<ReadOnlyAttribute(True), _
	CategoryAttribute("Field Properties"), _
	DesignOnlyAttribute(False), _
	DefaultValueAttribute(""), _
	BindableAttribute(False), _
	DescriptionAttribute("The length of the selected item"), _
	BrowsableAttribute(True)> _
	Public ReadOnly Property Length() As Long
		Get
			Return mLength
		End Get
	End Property
	<BindableAttribute(False), _
	DesignOnlyAttribute(False), _
	Browsable(False), _
	CategoryAttribute("Field Properties"), _
	[ReadOnly](True), _
	DefaultValueAttribute(""), _
	DescriptionAttribute("Specifies whether the selected item can contain a value of NULL")> _
	Public ReadOnly Property IsNullable() As Boolean
		Get
			Return mIsNullable
		End Get
	End Property
	<BindableAttribute(False), _
	DesignOnlyAttribute(False), _
	DefaultValueAttribute(""), _
	CategoryAttribute("Field Properties"), _
	[ReadOnly](True), _
	DescriptionAttribute("Specifies whether the selected item can contain a value of NULL"), _
	BrowsableAttribute(False)> _
	Public Property Table() As String
		Get
			Return mTable
		End Get
		Set(ByVal Value As String)
			mTable = Value
		End Set
	End Property
	<CategoryAttribute("Field Properties"), _
	DescriptionAttribute("Sepcifies xml type of the field"), _
	BindableAttribute(False), _
	DesignOnlyAttribute(False), _
	DefaultValueAttribute(""), _
	[ReadOnly](False), _
	BrowsableAttribute(False)> _
	Public ReadOnly Property XMLType() As String
		Get
			' Matching is exact and case-sensitive. Text types, dates, uniqueidentifier and binary
			' types map to "string". Every numeric type, including decimal, float, money and bit,
			' maps to "int", so "money" gives "int". An unlisted or differently cased name such as
			' "VARCHAR" or "xml" matches no case, and the getter returns Nothing.
			Select Case Me.mType
				Case "varchar"
					Return "string"
				Case "nvarchar"
					Return "string"
				Case "text"
					Return "string"
				Case "ntext"
					Return "string"
				Case "char"
					Return "string"
				Case "nchar"
					Return "string"

				Case "tinyint"
					Return "int"
				Case "smallint"
					Return "int"
				Case "int"
					Return "int"
				Case "bigint"
					Return "int"
				Case "decimal"
					Return "int"
				Case "float"
					Return "int"
				Case "money"
					Return "int"
				Case "real"
					Return "int"
				Case "numeric"
					Return "int"
				Case "smallmoney"
					Return "int"

				Case "bit"
					Return "int"

				Case "datetime"
					Return "string"
				Case "smalldatetime"
					Return "string"

				Case "uniqueidentifier"
					Return "string"

				Case "binary"
					Return "string"
				Case "varbinary"
					Return "string"
				Case "image"
					Return "string"
			End Select
		End Get
	End Property

	''' <summary>
	''' IsOutput is supplied by the caller because the parameter does not store direction. Boolean
	''' values concatenate as "True" or "False" and Length as decimal digits, and LoadXML's CBool
	''' and CLng parse these back. The element is indented one tab and each line ends with CRLF,
	''' ready for a caller to wrap in a `parameters` element.
	''' </summary>
	Public Function GetXML(ByVal IsOutput As Boolean) As String
		Dim strXML As String = vbTab & "<parameter>" & vbCrLf
		strXML &= vbTab & vbTab & "<name>" & Me.mName & "</name>" & vbCrLf
		strXML &= vbTab & vbTab & "<type>" & Me.mType & "</type>" & vbCrLf
		strXML &= vbTab & vbTab & "<userType>" & Me.mUserType & "</userType>" & vbCrLf
		strXML &= vbTab & vbTab & "<length>" & Me.mLength & "</length>" & vbCrLf
		strXML &= vbTab & vbTab & "<isNullable>" & Me.mIsNullable & "</isNullable>" & vbCrLf
		strXML &= vbTab & vbTab & "<isOutputParameter>" & IsOutput.ToString & "</isOutputParameter>" & vbCrLf
		strXML &= vbTab & vbTab & "<sqlName>" & Me.mSQLName.ToString & "</sqlName>" & vbCrLf
		strXML &= vbTab & "</parameter>" & vbCrLf
		Return strXML
	End Function

	''' <summary>
	''' Table is copied through its setter because no constructor accepts it.
	''' </summary>
	Public Function Clone() As Parameters
		Dim oClone As New Parameters(Me.mName, Me.mType, Me.mLength, Me.mIsNullable, Me.mDescription, Me.mUserType, Me.mSQLName)
		oClone.Table = Me.mTable
		Return oClone
	End Function
End Class

Public Class ParametersCollection
	Inherits CollectionBase

	''' <summary>
	''' Duplicates are accepted. FindByName and SetDescripion act on the first parameter with a
	''' matching name.
	''' </summary>
	Public Sub Add(ByVal oItem As Parameters)
		Me.List.Add(oItem)
	End Sub
	''' <summary>
	''' Out-of-range indexes raise a plain Exception rather than ArgumentOutOfRangeException. For
	''' example, Index 3 with Count 3 throws "Invalid Index".
	''' </summary>
	Public Sub Remove(ByVal Index As Integer)
		If Index >= 0 AndAlso Index < Me.List.Count Then
			List.RemoveAt(Index)
		Else
			Throw New Exception("Invalid Index")
		End If
	End Sub
	Public Function FindByName(ByVal pName As String) As Parameters
		Dim oItem As Parameters
		For Each oItem In Me.List
			If oItem.Name.ToUpper = pName.ToUpper Then
				Return oItem
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Reads the `parameter` elements under the `parameters` child of oNode and appends them
	''' without clearing existing items. Only parameters whose direction equals IsOutput are kept,
	''' so loading inputs and outputs into separate collections takes two calls. Each loaded
	''' parameter gets an empty Description, and Table is set to Parent.
	''' </summary>
	Public Sub LoadXML(ByVal oNode As XmlNode, ByVal IsOutput As Boolean, ByVal Parent As String)
		Dim oParamNode As XmlNode
		Dim oParam As Parameters

		For Each oParamNode In oNode.SelectNodes("parameters/parameter")
			' A parameter is skipped unless all seven children exist. Because AndAlso
			' short-circuits, the direction test runs only once isOutputParameter is known to
			' exist. UCase lets "TRUE" and "true" both parse. Text that CBool or CLng cannot
			' convert throws InvalidCastException and stops the load partway through.
			If Not oParamNode.SelectSingleNode("name") Is Nothing AndAlso _
			Not oParamNode.SelectSingleNode("type") Is Nothing AndAlso _
			Not oParamNode.SelectSingleNode("length") Is Nothing AndAlso _
			Not oParamNode.SelectSingleNode("isNullable") Is Nothing AndAlso _
			Not oParamNode.SelectSingleNode("isOutputParameter") Is Nothing AndAlso _
			Not oParamNode.SelectSingleNode("userType") Is Nothing AndAlso _
			Not oParamNode.SelectSingleNode("sqlName") Is Nothing AndAlso _
			CBool(UCase(oParamNode.SelectSingleNode("isOutputParameter").InnerText)) = IsOutput Then
				oParam = New Parameters(oParamNode.SelectSingleNode("name").InnerText, oParamNode.SelectSingleNode("type").InnerText, CLng(oParamNode.SelectSingleNode("length").InnerText), CBool(oParamNode.SelectSingleNode("isNullable").InnerText), "", oParamNode.SelectSingleNode("userType").InnerText, oParamNode.SelectSingleNode("sqlName").InnerText)
				oParam.Table = Parent
				Me.Add(oParam)
			End If
		Next
	End Sub
	''' <summary>
	''' An unknown name is ignored silently. This is the way to restore descriptions after LoadXML,
	''' which sets them to empty.
	''' </summary>
	Public Sub SetDescripion(ByVal pName As String, ByVal pDescription As String)
		Dim oParam As Parameters = Me.FindByName(pName)
		If Not oParam Is Nothing Then
			oParam.Description = pDescription
		End If
	End Sub

	''' <summary>
	''' Bounds are checked before the cast, so callers get "Invalid Index" instead of the list's own
	''' exception.
	''' </summary>
	Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Parameters
		Get
			If Index < 0 OrElse Index >= Me.List.Count Then
				Throw New Exception("Invalid Index")
			End If
			Return CType(Me.List(Index), Parameters)
		End Get
	End Property

	''' <summary>
	''' The copy is deep: each parameter is cloned, so setting Description or Table on the copy
	''' leaves the original unchanged.
	''' </summary>
	Public Function Clone() As ParametersCollection
		Dim pCollection As New ParametersCollection
		Dim oParam As Parameters

		For Each oParam In Me.List
			pCollection.Add(oParam.Clone())
		Next

		Return pCollection
	End Function
End Class
