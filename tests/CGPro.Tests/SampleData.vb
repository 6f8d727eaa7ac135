Imports ServersDLL
Imports ServersDLL.DataLayer

''' <summary>
''' The shared sample model for tests: one server with the database Shop, built the way the SQL
''' Server loaders of ZalraNex build it (SQL Server type names, lengths, loader flags and bounds).
''' </summary>
Public Module SampleData

    ''' <summary>
    ''' Path of the T-SQL token file, taken from the application's startup folder and joined with a
    ''' backslash. Servers and AddSuppliers each load their own HighLighter from it.
    ''' </summary>
    Public ReadOnly Property TokenFile As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\TSQL.xml"
        End Get
    End Property

    ' As SQLTableLoader.LoadFields: (name, type, length, precision, scale, default, nullable,
    ' primary key, identity, foreign key, description, user type, SQL name), owner table and
    ' the bounds of SetFieldLengthBoundaries.
    Private Function NewField(ByVal pTable As String, ByVal pName As String, ByVal pType As String, ByVal pLength As Long, ByVal pPrecision As Long, ByVal pScale As Long, ByVal pDefault As String, ByVal pNullable As Boolean, ByVal pPK As Boolean, ByVal pIdentity As Boolean, ByVal pFK As Boolean, ByVal pMin As String, ByVal pMax As String) As Field
        ' The description is left empty, and the user type and SQL name repeat pType and pName, so
        ' each sample column's user type equals its SQL type and its SQL name equals its name.
        Dim oField As New Field(pName, pType, pLength, pPrecision, pScale, pDefault, pNullable, pPK, pIdentity, pFK, "", pType, pName)
        oField.Table = pTable
        ' Bounds are kept as text. For example, int gets "-2147483648".."2147483647", varchar(50)
        ' gets "0".."50", bit gets "0".."1", and datetime gets "" for both.
        oField.MinLength = pMin
        oField.MaxLength = pMax
        Return oField
    End Function

    ''' <summary>
    ''' Each table gets owner dbo, a SQL name equal to its name, an empty description and its CREATE
    ''' TABLE text as the script. The create date is fixed text, so the built objects do not depend
    ''' on the clock.
    ''' </summary>
    Private Function NewTable(ByVal oHighLighter As HighLighter, ByVal pName As String, ByVal pFields As FieldCollection, ByVal pScript As String) As Table
        Dim oTable As New Table(oHighLighter, pName, pFields, "")
        oTable.Owner = "dbo"
        oTable.CreateDate = "2024-01-15 10:30:00"
        oTable.SQLName = pName
        oTable.Script = pScript
        Return oTable
    End Function

    ''' <summary>
    ''' Builds a new object graph on each call, so a test can change it freely. The graph has one
    ''' server holding one database with two tables, one view, one procedure, one function and one
    ''' relationship. All of these share a single HighLighter.
    ''' </summary>
    Public Function Servers() As ServerCollection
        Dim oHighLighter As New HighLighter(TokenFile)
        Dim sMin As String = "-2147483648", sMax As String = "2147483647"
        Dim sMoneyMin As String = "-922337203685477.5807", sMoneyMax As String = "922337203685477.5807"

        ' Field order here is the column order of the CREATE TABLE script below. Balance is the
        ' only nullable column, and money carries precision 19 and scale 4.
        Dim oCustomerFields As New FieldCollection
        oCustomerFields.Add(NewField("Customer", "CustomerID", "int", 0, 10, 0, "", False, True, True, False, sMin, sMax))
        oCustomerFields.Add(NewField("Customer", "Name", "varchar", 50, 0, 0, "", False, False, False, False, "0", "50"))
        oCustomerFields.Add(NewField("Customer", "Created", "datetime", 0, 0, 0, "(getdate())", False, False, False, False, "", ""))
        oCustomerFields.Add(NewField("Customer", "Active", "bit", 0, 0, 0, "((1))", False, False, False, False, "0", "1"))
        oCustomerFields.Add(NewField("Customer", "Balance", "money", 0, 19, 4, "", True, False, False, False, sMoneyMin, sMoneyMax))

        Dim oOrderFields As New FieldCollection
        oOrderFields.Add(NewField("Orders", "OrderID", "int", 0, 10, 0, "", False, True, True, False, sMin, sMax))
        ' This is the only field in the sample whose foreign-key flag is True. It matches the
        ' Relationship added to the database further down.
        oOrderFields.Add(NewField("Orders", "CustomerID", "int", 0, 10, 0, "", False, False, False, True, sMin, sMax))
        oOrderFields.Add(NewField("Orders", "OrderDate", "datetime", 0, 0, 0, "", False, False, False, False, "", ""))
        oOrderFields.Add(NewField("Orders", "Total", "money", 0, 19, 4, "", False, False, False, False, sMoneyMin, sMoneyMax))

        Dim oTables As New TableCollection
        ' Customer is added first and Orders second, so they are Tables(0) and Tables(1). The
        ' solution tests pick them by those positions.
        oTables.Add(NewTable(oHighLighter, "Customer", oCustomerFields,
            "CREATE TABLE Customer (" & vbCrLf &
            "CustomerID int IDENTITY(1,1) NOT NULL PRIMARY KEY," & vbCrLf &
            "Name varchar(50) NOT NULL," & vbCrLf &
            "Created datetime NOT NULL DEFAULT (getdate())," & vbCrLf &
            "Active bit NOT NULL DEFAULT ((1))," & vbCrLf &
            "Balance money NULL)" & vbCrLf))
        oTables.Add(NewTable(oHighLighter, "Orders", oOrderFields,
            "CREATE TABLE Orders (" & vbCrLf &
            "OrderID int IDENTITY(1,1) NOT NULL PRIMARY KEY," & vbCrLf &
            "CustomerID int NOT NULL REFERENCES Customer (CustomerID)," & vbCrLf &
            "OrderDate datetime NOT NULL," & vbCrLf &
            "Total money NOT NULL)" & vbCrLf))

        ' As SQLViewLoader: the columns keep their types and flags; no bounds are set.
        Dim oViewFields As New FieldCollection
        ' Each pair is (source table, column). The lookup needs both tables already added to
        ' oTables and each named column present in it.
        For Each sColumn As String() In New String()() {New String() {"Customer", "CustomerID"}, New String() {"Customer", "Name"}, New String() {"Orders", "OrderID"}, New String() {"Orders", "OrderDate"}, New String() {"Orders", "Total"}}
            Dim oSource As Field = oTables.FindByName(sColumn(0)).Fields.FindByName(sColumn(1))
            ' Copies type, length, precision, scale and the key flags from the source column. The
            ' default and description are emptied, IsKey goes into the foreign-key position, and
            ' no bounds are set.
            Dim oField As New Field(oSource.Name, oSource.Type, oSource.Length, oSource.Precision, oSource.Scale, "", oSource.IsNullable, oSource.IsPrimaryKey, oSource.IsIdentity, oSource.IsKey, "", oSource.Type, oSource.SQLName)
            oField.Table = "CustomerOrders"
            oViewFields.Add(oField)
        Next
        ' The View constructor takes the script before the empty description and the fields last,
        ' unlike Table, which takes the fields before the description.
        Dim oView As New View(oHighLighter, "CustomerOrders",
            "CREATE VIEW CustomerOrders AS" & vbCrLf &
            "SELECT Customer.CustomerID, Customer.Name, Orders.OrderID, Orders.OrderDate, Orders.Total" & vbCrLf &
            "FROM Customer INNER JOIN Orders ON Orders.CustomerID = Customer.CustomerID" & vbCrLf, "", oViewFields)
        oView.Owner = "dbo"
        oView.CreateDate = "2024-01-15 10:31:00"
        oView.SQLName = "CustomerOrders"
        Dim oViews As New ViewCollection
        oViews.Add(oView)

        ' As SQLProcedureLoader: parameter names keep their @.
        Dim oProcParameters As New ParametersCollection
        ' Procedure parameters are given length 0, while the function's int and money parameters
        ' below get 4 and 8, the SQL Server storage sizes of those types.
        oProcParameters.Add(New Parameters("@CustomerID", "int", 0, True, "", "int", "@CustomerID"))
        oProcParameters.Add(New Parameters("@FromDate", "datetime", 0, True, "", "datetime", "@FromDate"))
        ' Every parameter is tied to its owning procedure through Table.
        For Each oParameter As Parameters In oProcParameters
            oParameter.Table = "GetCustomerOrders"
        Next
        Dim oProc As New StoredProc(oHighLighter, "GetCustomerOrders",
            "CREATE PROCEDURE GetCustomerOrders @CustomerID int, @FromDate datetime AS" & vbCrLf &
            "-- orders of one customer since a date" & vbCrLf &
            "SELECT OrderID, OrderDate, Total FROM Orders WHERE CustomerID = @CustomerID AND OrderDate >= @FromDate" & vbCrLf, oProcParameters, "")
        oProc.Owner = "dbo"
        oProc.CreateDate = "2024-01-15 10:32:00"
        Dim oProcs As New StoredProcCollection
        oProcs.Add(oProc)

        ' As SQLFunctionLoader: input parameters lose the @; the unnamed result is Return_Value.
        Dim oFunctionParameters As New ParametersCollection
        oFunctionParameters.Add(New Parameters("CustomerID", "int", 4, True, "", "int", "CustomerID"))
        Dim oReturnParameters As New ParametersCollection
        oReturnParameters.Add(New Parameters("Return_Value", "money", 8, True, "", "money", "Return_Value"))
        ' Each collection holds one parameter, so index 0 is the only entry to tie to the
        ' function.
        oFunctionParameters(0).Table = "CustomerTotal"
        oReturnParameters(0).Table = "CustomerTotal"
        Dim oFunction As New StoredFunction(oHighLighter, "CustomerTotal",
            "CREATE FUNCTION CustomerTotal (@CustomerID int) RETURNS money AS" & vbCrLf &
            "BEGIN" & vbCrLf &
            "RETURN (SELECT SUM(Total) FROM Orders WHERE CustomerID = @CustomerID)" & vbCrLf &
            "END" & vbCrLf, oFunctionParameters, 0, oReturnParameters, "CustomerTotal")
        oFunction.Owner = "dbo"
        oFunction.CreateDate = "2024-01-15 10:33:00"
        Dim oFunctions As New StoredFunctionCollection
        oFunctions.Add(oFunction)

        ' The Database constructor takes tables, procedures, functions and views in that order,
        ' which is not the order they are built in above.
        Dim oDatabase As New Database("Shop", oTables, oProcs, oFunctions, oViews)
        ' A supplied-credentials SQL Server connection to Shop. The end-to-end solution test
        ' replaces it with one that points at its own listener.
        oDatabase.ConnectionString = New ConnectionString.SQLConnectionString("localhost", "Shop", ConnectionString.ConnectionType.Supplied, "shopuser", "shoppass")
        ' As SQLRelationshipLoader: the foreign key side left, the referenced side right.
        oDatabase.Relationships.Add(New Relationship(JoinType.TypeLeftJoin, "CustomerID", "Orders", "CustomerID", "Customer"))

        Dim oDatabases As New DatabaseCollection
        oDatabases.Add(oDatabase)
        Dim oServers As New ServerCollection
        ' The server gets the same host name as the connection string's data source.
        oServers.Add(New Server("localhost", oDatabases))
        Return oServers
    End Function

    ''' <summary>Adds supplier (identity key, a defaulted NOT NULL column last, nullable columns between) and part, whose supplierid refers to it.</summary>
    Public Sub AddSuppliers(ByVal oDatabase As Database)
        ' Appends to whatever database is passed in, after the tables it already has, so the
        ' positions of existing tables do not change. It loads a HighLighter of its own rather
        ' than sharing one with Servers.
        Dim oHighLighter As New HighLighter(TokenFile)
        Dim sMin As String = "-2147483648", sMax As String = "2147483647"
        Dim oFields As New FieldCollection
        oFields.Add(NewField("supplier", "supplierid", "int", 0, 10, 0, "", False, True, True, False, sMin, sMax))
        oFields.Add(NewField("supplier", "suppliername", "varchar", 60, 0, 0, "", False, False, False, False, "0", "60"))
        oFields.Add(NewField("supplier", "city", "varchar", 40, 0, 0, "", True, False, False, False, "0", "40"))
        oFields.Add(NewField("supplier", "rating", "int", 0, 10, 0, "", True, False, False, False, sMin, sMax))
        oFields.Add(NewField("supplier", "createdon", "datetime", 0, 0, 0, "(getdate())", False, False, False, False, "", ""))
        ' The whole CREATE TABLE is one line, while the Customer and Orders scripts break after
        ' each column.
        oDatabase.Tables.Add(NewTable(oHighLighter, "supplier", oFields, "CREATE TABLE supplier (supplierid int IDENTITY PRIMARY KEY, suppliername varchar(60) NOT NULL, city varchar(40) NULL, rating int NULL, createdon datetime NOT NULL DEFAULT getdate())" & vbCrLf))
        oFields = New FieldCollection
        oFields.Add(NewField("part", "partid", "int", 0, 10, 0, "", False, True, True, False, sMin, sMax))
        oFields.Add(NewField("part", "supplierid", "int", 0, 10, 0, "", False, False, False, True, sMin, sMax))
        oFields.Add(NewField("part", "partname", "varchar", 50, 0, 0, "", False, False, False, False, "0", "50"))
        oDatabase.Tables.Add(NewTable(oHighLighter, "part", oFields, "CREATE TABLE part (partid int IDENTITY PRIMARY KEY, supplierid int NOT NULL REFERENCES supplier (supplierid), partname varchar(50) NOT NULL)" & vbCrLf))
        ' Built like the Orders to Customer relationship: the referencing column and table part
        ' come first, then the referenced column and supplier.
        oDatabase.Relationships.Add(New Relationship(JoinType.TypeLeftJoin, "supplierid", "part", "supplierid", "supplier"))
    End Sub

End Module
