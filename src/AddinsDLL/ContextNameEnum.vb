' Numbers the code-generation contexts, from the four stored procedure kinds through data,
' collection, facia and view objects to a default, and adds aliases sharing each context's value.
Imports System.Data.SqlClient
Imports GeneratorOptions
Imports ServersDLL

Public Enum ContextNameEnum
	InsertProcedure = 0
	UpdateProcedure = 1
	DeleteProcedure = 2
	SelectProcedure = 3
	DataAccessObjects = 4
	DataObjects = 5
	DataCollections = 6
	FaciaObjects = 7
	WindowsViewObjects = 8
	WindowsDataViewObjects = 9
	DefaultName = 10
	' The names the generators use, each on the context it means.
	Insert = InsertProcedure
	Update = UpdateProcedure
	Delete = DeleteProcedure
	[Select] = SelectProcedure
	[Class] = DefaultName
	DataAccessLayerItemName = DataAccessObjects
	DataObjectName = DataObjects
	FaciaObjectName = FaciaObjects
	FaciaCollectionName = DataCollections
	UserInterfaceName = WindowsDataViewObjects
End Enum
