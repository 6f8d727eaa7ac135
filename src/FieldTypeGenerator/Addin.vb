Imports System.Text
Imports AddinsDLL
Imports ServersDLL.DataLayer
Imports GeneratorOptions
Imports System.Windows.Forms

''' <summary>
''' Add-in that groups matching columns into shared types per database and writes a wrapper class
''' for each into Database.TypeScript.
''' </summary>
Public Class Addin
    Inherits AddIns

    Event ShowWindow(ByVal pForm As Form)
    Event ReportProgress(ByVal pCurrent As Integer)
    Event ReportError(ByVal ex As Exception)
    Event ReportMessage(ByVal pMessage As String)
    ''' <summary>
    ''' Raised with the server collection once processing ends, whether it succeeded or not.
    ''' </summary>
    Event Finished(ByVal oServer As Object)

    Dim mDatSet As New DataSet

    Dim mServers As ServerCollection
    Dim mOptions As GeneratorOptions.GeneratorOptions
    Dim mTemplate As Template
    Dim mGeneratedTypes As New Hashtable
    Dim mProcessedTotal As Integer
    Dim NumberOfObjects As Integer
    Dim mKey As String
    Dim mObject As GenerationObject

    ''' <summary>
    ''' Must run before HandleMenu; every processing method reads mServers, mOptions and mKey.
    ''' </summary>
    Public Overloads Overrides Sub Initialize(ByVal oServers As Object, ByVal oOptions As Object, ByVal Key As String)
        ' This will be passed the server before processing, if the addin is not a server specific addin
        mServers = CType(oServers, ServerCollection)
        mOptions = CType(oOptions, GeneratorOptions.GeneratorOptions)
        mKey = Key

    End Sub

    Public Overloads Overrides Sub GetNextWindow()
        ' This will be called when the user clicks next on the last
        ' add-ins window, you must raise a "ShowWindow" event and pass the form object
        ' raise the ReportError event if this goes wrong, or just don't define this method if you don't
        ' need any options
    End Sub

    Public Overloads Overrides Sub GetUserOptions()
        ' This will be called when the user right-clicks on the add in name in the treeview
        ' you must raise a "ShowWindow" event and pass the form object
        ' raise the ReportError event if this goes wrong, or just don't define this method if you don't
        ' need any options

    End Sub

    Public Overloads Overrides Sub UseWizardFlag()
    End Sub

    Public Overloads Overrides Sub HandleMenu(ByVal pOption As Integer)
        ' Determine what option was clicked, and process it
        Try
            ' Only option 0 does anything. Other values are ignored, and errors are raised as
            ' ReportError, not thrown.
            Select Case pOption
                Case 0
                    ProcessStrongTypes()
            End Select
        Catch ex As Exception
            RaiseEvent ReportError(ex)
        End Try
    End Sub

#Region "Process Strong Types"

    ''' <summary>
    ''' Process setting the field's strong types
    ''' </summary>
    ''' <remarks>This will be called as the second stage in the code
    ''' generation processing</remarks>
    Private Sub ProcessStrongTypes()

        ' GenerationObject is built from the options, so Initialize must have run first.
        Dim mObject As New GenerationObject(mOptions)
        Dim NetServer As Server
        Dim ProcessedInComs As Boolean = False

        Try

            Dim MyAuthentication As New Support(mKey, "382")
            ' throw an error if the support is for an older version than this product
            If MyAuthentication.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If

            If mOptions.CodeGenerationOptions.UseTypes = True Then

                ' get the template
                CreateTypeTemplate(mObject)

                RaiseEvent ReportMessage("Generating Strong Data Types")

                ' setup the GenerationObject to know about the types server
                CreateDataTypeInfo(mObject)

                ' Count items
                CountItems()

                ' for every type in the server
                For Each NetServer In mServers
                    For Each db As Database In NetServer.DatabaseCollection

                        Dim sbTypeScript As New StringBuilder

                        ' header
                        sbTypeScript.Append(mTemplate.GetItem("ExtraImports"))
                        ' COM interop code goes only into the first database's script across all
                        ' servers, so the generated code holds it once.
                        If ProcessedInComs = False Then
                            sbTypeScript.Append(mTemplate.GetItem("ComInterop"))
                        End If
                        ProcessedInComs = True

                        ' Only the header is in the builder at this point, so @@VERSION inside the
                        ' type scripts appended later is left untouched.
                        sbTypeScript.Replace("@@VERSION", mOptions.ApplicationVersion.ToString)

                        ' namespaces
                        If mOptions.Namespaces.UseNamesSpaces = True AndAlso (mOptions.Namespaces.TypesNameSpace IsNot Nothing) AndAlso mOptions.Namespaces.TypesNameSpace.Trim > "" Then
                            sbTypeScript.Append(mObject.StartNameSpace.Replace("@@NAMESPACE", mOptions.Namespaces.TypesNameSpace & vbCrLf))
                        End If

                        NumberOfObjects = db.Types.Count

                        ' process every type object in the current server
                        For Each TypeObject As TypeObject In db.Types
                            ' ProcessType also stores each type's script on the TypeObject itself.
                            sbTypeScript.Append(ProcessType(TypeObject, mObject) & vbCrLf)
                            moveProcessTypesBar()
                        Next

                        ' namespaces
                        If mOptions.Namespaces.UseNamesSpaces = True AndAlso (mOptions.Namespaces.TypesNameSpace IsNot Nothing) AndAlso mOptions.Namespaces.TypesNameSpace.Trim > "" Then
                            sbTypeScript.Append(vbCrLf & mObject.EndNameSpace)
                        End If

                        ' One script per database: imports, optional interop, the namespace
                        ' wrapper, and every type class in collection order.
                        db.TypeScript = sbTypeScript.ToString

                    Next
                Next

            End If

        Catch ex As Exception
            ' Errors are reported, not thrown. Finished is raised in every case, including expiry,
            ' UseTypes being off, and failure.
            RaiseEvent ReportError(ex)
        Finally
            RaiseEvent Finished(mServers)
        End Try

    End Sub

    Private Sub CountItems()
        For Each NetServer As Server In mServers
            For Each db As Database In NetServer.DatabaseCollection
                For Each tab As Table In db.Tables
                    NumberOfObjects += 1
                Next
                For Each tab As ServersDLL.DataLayer.View In db.Views
                    NumberOfObjects += 1
                Next
                For Each tab As StoredFunction In db.StoredFunctions
                    NumberOfObjects += 1
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Increments the progress bar
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub moveProcessTypesBar()
        mProcessedTotal += 1
        ' Percent done is processed divided by a hundredth of the total. Example: 50 of 200 gives
        ' 50 / 2 = 25. mProcessedTotal is never reset, so the clamp keeps reports at or below 100.
        Dim Temp As Integer = CInt(mProcessedTotal / (NumberOfObjects / 100))
        If Temp > 100 Then Temp = 100
        RaiseEvent ReportProgress(Temp)
    End Sub

    ''' <summary>
    ''' Process a strong type into the scripts
    ''' </summary>
    ''' <param name="pType">The Server object that is to be processed</param>
    ''' <param name="pObject">The Server object that is to be processed</param>
    ''' <remarks></remarks>
    Private Function ProcessType(ByRef pType As TypeObject, ByVal pObject As GenerationObject) As String

        Dim mTotalScript As New StringBuilder

        ' Guid types give an empty script, and the empty builder is returned.
        If Not pType.Type = "Guid" Then

            ' append class code
            mTotalScript.Append(mTemplate.GetItem("Class"))

            ' set class name
            mTotalScript.Replace("@@NAME", pType.Name)

            ' figure a possible comment over these fields
            Dim Comment As String
            ' Comment starts as Nothing, which & treats as an empty string. Types are always
            ' created holding a field, so at least one name is appended.
            For Each field As Field In pType.Fields
                Comment = Comment & field.Table & "." & field.Name & ", "
            Next
            ' Drops the trailing separator. Example: "Orders.CustomerID, Invoices.CustomerID, "
            ' becomes "Orders.CustomerID, Invoices.CustomerID".
            If Comment.EndsWith(", ") = True Then
                Comment = Comment.Substring(0, Comment.Length - 2)
            End If

            ' add a header for this type object
            mTotalScript = New StringBuilder(pObject.GetHeader("ClassHeader", _
                                                               "@@CLASSCOMMENT", _
                                                               pType.Name, _
                                                               mTotalScript.ToString, _
                                                               "This object represents a type for the following fields: " & Comment, _
                                                               2, _
                                                               ""))

            ' set constructor script
            mTotalScript.Replace("@@CONSTRUCTORS", _
                                 ProcessConstructors(pType, pObject))

            ' set member variables
            mTotalScript.Replace("@@MEMBERVARIABLES", _
                                 ProcessMemberVariables(pType, pObject))

            ' set properties
            mTotalScript.Replace("@@PROPERTIES", _
                                 ProcessProperties(pType, pObject))

            ' object overrides
            mTotalScript.Replace("@@OVERRIDES", _
                                 ProcessOverrides(pType, pObject))

            ' asserts for properties
            mTotalScript.Replace("@@ASSERTS", _
                                 ProcessAsserts(pType, pObject))

            ' strip the regions if not required
            mTotalScript = New StringBuilder(pObject.ReplaceRegionTag(mTotalScript.ToString, "@@STARTASSERTREGION", "@@ENDASSERTREGION", mOptions.Regions.AssertsRegionName))
            mTotalScript = New StringBuilder(pObject.ReplaceRegionTag(mTotalScript.ToString, "@@STARTMEMBERSREGION", "@@ENDMEMBERSREGION", mOptions.Regions.MemberVariableRegionName))

            ' if we can convert to base
            If mOptions.CodeGenerationOptions.CreateConverters = True Then
                mTotalScript.Replace("@@TYPECONVERSION", ProcessTypeConversion(pType, pObject))
                mTotalScript.Replace("@@IMPLEMENTS", mTemplate.GetItem("Implements"))
            Else
                ' else
                mTotalScript.Replace("@@TYPECONVERSION", _
                                     "")
                mTotalScript.Replace("@@IMPLEMENTS", _
                                     "")
            End If

            ' update the type
            pType.Script = mTotalScript.ToString

        Else

            pType.Script = ""

        End If

        Return mTotalScript.ToString

    End Function

    ''' <summary>
    ''' Process a conversion
    ''' </summary>
    ''' <param name="pTemplate">The template to process from</param>
    ''' <param name="pVariablePrefix">The variableprefix of the member variable</param>
    ''' <param name="pVariableName">The member variable name</param>
    ''' <param name="pToType">The base type to</param>
    ''' <param name="pBaseType">The type name to write</param>
    ''' <returns>The converted string</returns>
    ''' <remarks></remarks>
    Private Function ProcessTypeConverison(ByVal pTemplate As String, _
                                           ByVal pVariablePrefix As String, _
                                           ByVal pVariableName As String, _
                                           ByVal pToType As String, _
                                           ByVal pBaseType As String) As String

        Dim mTemp As New StringBuilder
        mTemp.Append(pTemplate)
        mTemp.Replace("@@VARIABLEPREFIX", pVariablePrefix)
        mTemp.Replace("@@VARIABLENAME", pVariableName)
        mTemp.Replace("@@TYPE", pBaseType)
        mTemp.Replace("@@BASETYPE", mObject.GetLanguageItem(pToType))
        mTemp.Replace("@@CONVERTTYPE", pToType)

        Return mTemp.ToString

    End Function

    ''' <summary>
    ''' Process the conversion of an object to the strong type from a basic type
    ''' </summary>
    ''' <param name="pTemplate">The template for the output</param>
    ''' <param name="pFromName"></param>
    ''' <param name="pBaseType"></param>
    ''' <param name="pCastName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessTypeConversionTo(ByVal pTemplate As String, _
                                             ByVal pFromName As String, _
                                             ByVal pBaseType As String, _
                                             ByVal pCastName As String) As String
        Dim mTemp As New StringBuilder
        mTemp.Append(pTemplate)
        mTemp.Replace("@@FROMNAME", pFromName)
        mTemp.Replace("@@BASETYPE", pBaseType)
        mTemp.Replace("@@CASTNAME", pCastName)

        Return mTemp.ToString
    End Function

    ''' <summary>
    ''' Process class type conversions
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function ProcessTypeConversion(ByRef pType As TypeObject, ByVal pObject As GenerationObject) As String

        Dim mTemp As New StringBuilder

        ' get the caps
        Dim mCaps As New VariableCapabilities
        ' Every field in a type shares the same database type, so the first field decides which
        ' conversions are allowed.
        mCaps.SetCapabilities(pObject.GetVBType(pType.Fields(0).Type))

        ' get the variables prefix for this type as a member variable to ToType
        mTemp.Append(mTemplate.GetItem("Type Conversion"))
        mTemp.Replace("@@VARIABLEPREFIX", pObject.GetVariablePrefix(pType))
        mTemp.Replace("@@VARIABLENAME", pType.Fields(0).Name)
        mTemp.Replace("@@TYPE", pObject.GetVBType(pType.Fields(0).Type).Replace("()", ""))

        ' Boolean
        If mCaps.CanBeBoolean = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Boolean", _
                                               "Boolean"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Boolean", _
                                                 "Boolean"))
        End If

        ' Byte
        If mCaps.CanBeByte = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Byte", _
                                               "Byte"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Byte", _
                                                 "Byte"))
        End If

        ' Char
        If mCaps.CanBeChar = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Char", _
                                               "Char"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Char", _
                                                 "Char"))
        End If

        ' Decimal
        If mCaps.CanBeDecimal = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Decimal", _
                                               "Decimal"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Decimal", _
                                                 "Decimal"))
        End If

        ' Double
        If mCaps.CanBeDouble = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Double", _
                                               "Double"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Double", _
                                                 "Double"))
        End If

        ' Int16
        If mCaps.CanBeInt16 = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Int16", _
                                               "Int16"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Int16", _
                                                 "Int16"))
        End If

        ' Int32
        If mCaps.CanBeInt32 = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Int32", _
                                               "Int32"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Int32", _
                                                 "Int32"))
        End If

        ' Int64
        If mCaps.CanBeInt64 = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Int64", _
                                               "Int64"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Int64", _
                                                 "Int64"))
        End If

        ' SByte
        If mCaps.CanBeSByte = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "SByte", _
                                               "SByte"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "SByte", _
                                                 "SByte"))
        End If

        ' Single
        If mCaps.CanBeSingle = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "Single", _
                                               "Single"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "Single", _
                                                 "Single"))
        End If

        ' String
        If mCaps.CanBeString = True Then
            ' String is the only target whose written name differs from its conversion name.
            ' "String1" goes into @@TYPE here and into @@CASTNAME in the not-allowed branch.
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "String", _
                                               "String1"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "String", _
                                                 "String1"))
        End If

        ' UInt16
        If mCaps.CanBeUInt16 = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "UInt16", _
                                               "UInt16"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "UInt16", _
                                                 "UInt16"))
        End If

        ' UInt32
        If mCaps.CanBeUInt32 = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "UInt32", _
                                               "UInt32"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "UInt32", _
                                                 "UInt32"))
        End If

        ' UInt64
        If mCaps.CanBeUInt64 = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "UInt64", _
                                               "UInt64"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "UInt64", _
                                                 "UInt64"))
        End If

        ' Date...
        If mCaps.CanBeDateTime = True Then
            mTemp.Append(ProcessTypeConverison(mTemplate.GetItem("Allowed ToType"), _
                                               pObject.GetVariablePrefix(pType), _
                                               pType.Fields(0).Name, _
                                               "DateTime", _
                                               "DateTime"))
        Else
            mTemp.Append(ProcessTypeConversionTo(mTemplate.GetItem("NotAllowed ToType"), _
                                                 pObject.GetVBType(pType.Fields(0).Type), _
                                                 "DateTime", _
                                                 "DateTime"))
        End If

        Return mTemp.ToString

    End Function

    ''' <summary>
    ''' Process member variable for the type object
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function ProcessMemberVariables(ByVal pType As TypeObject, ByVal pObject As GenerationObject) As String
        Dim mTemp As String

        ' get the member variables template
        mTemp = mTemplate.GetItem("Member Variables")

        ' set the name
        mTemp = mTemp.Replace("@@MEMBERNAME", _
                              GetMemberVariableName(pType, pObject))

        ' set type string
        mTemp = mTemp.Replace("@@TYPE", _
                              pType.Type)

        Return mTemp

    End Function

    ''' <summary>
    ''' Process constructor method for the type object
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function ProcessConstructors(ByVal pType As TypeObject, ByVal pObject As GenerationObject) As String
        Dim mTemp As New StringBuilder

        ' ad database server specific Constructor
        mTemp.Append(mTemplate.GetItem("Constructor"))

        ' replace type and name
        mTemp.Replace("@@NAME", GetPropertyMethodName(pType))
        mTemp.Replace("@@TYPE", pType.Type)

        ' replace member variable info
        mTemp.Replace("@@MEMBERNAME", GetMemberVariableName(pType, pObject))
        mTemp.Replace("@@CLASSNAME", pType.Name)

        ' replace any convertor methods
        mTemp.Replace("@@CONVERT", pObject.GetConverter("p" & GetPropertyMethodName(pType), "Object", pType.Type))
        ' The default value depends on the first field's database type.
        mTemp.Replace("@@DEFAULT", pObject.GetDefaultValue(pType.Fields(0).Type))

        ' strip the regions if not required
        mTemp = New StringBuilder(pObject.ReplaceRegionTag(mTemp.ToString, "@@STARTREGION", "@@ENDREGION", mOptions.Regions.ConstructorRegionName))

        ' add header comments
        mTemp = New StringBuilder(pObject.GetHeader("ClassHeader", "@@FUNCTIONCOMMENT", "New", mTemp.ToString, "This method initialises the object.", 2, ""))

        Return mTemp.ToString

    End Function

    ''' <summary>
    ''' Process the properties for the type object
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function ProcessProperties(ByVal pType As TypeObject, ByVal pObject As GenerationObject) As String

        Dim mTemp As New StringBuilder

        ' Append the property method
        If pObject.IsBinaryArray(pType.Fields(0).Type) = False Then
            mTemp.Append(mTemplate.GetItem("Property"))
        Else
            mTemp.Append(mTemplate.GetItem("BinaryProperty"))
        End If

        mTemp.Replace("@@NAME", GetPropertyMethodName(pType))
        mTemp.Replace("@@TYPE", pType.Type)

        mTemp.Replace("@@MEMBERNAME", GetMemberVariableName(pType, pObject))
        ' Date nulls are written as Convert.ToDateTime(...) around the field's DefaultNullValue,
        ' so the generated property gets a DateTime.
        If pObject.FieldIsDate(pType.Fields(0).Type) Then
            mTemp = mTemp.Replace("@@NULL", "Convert.ToDateTime(" & pType.Fields(0).DefaultNullValue & ")")
        Else
            mTemp = mTemp.Replace("@@NULL", pType.Fields(0).DefaultNullValue)
        End If

        ' strip the regions if not required
        mTemp = New StringBuilder(pObject.ReplaceRegionTag(mTemp.ToString, "@@STARTREGION", "@@ENDREGION", mOptions.Regions.PropertiesRegionName))

        ' add header comments
        mTemp = New StringBuilder(pObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Value", mTemp.ToString, "This method provides safe access to " & GetMemberVariableName(pType, pObject) & ".", 2, ""))

        Return mTemp.ToString

    End Function

    ''' <summary>
    ''' Process the ToString, equals etc for the class
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function ProcessOverrides(ByVal pType As TypeObject, ByVal pObject As GenerationObject) As String

        Dim mTemp As New StringBuilder

        ' ProcessStrongTypes calls this only when UseTypes is true. For any other caller this
        ' returns an empty string.
        If mOptions.CodeGenerationOptions.UseTypes = False Then
            Return ""
        End If

        ' Binary array fields use separate overrides templates.
        If pObject.IsBinaryArray(pType.Fields(0).Type) = True Then
            mTemp.Append(mTemplate.GetItem("BinaryOverrides"))
        Else
            mTemp.Append(mTemplate.GetItem("Overrides"))
        End If

        ' replace member variable info
        mTemp.Replace("@@MEMBERVARIABLE", GetMemberVariableName(pType, pObject))
        mTemp.Replace("@@TYPENAME", pType.Name)

        ' strip the regions if not required
        mTemp = New StringBuilder(pObject.ReplaceRegionTag(mTemp.ToString, "@@STARTREGION", "@@ENDREGION", mOptions.Regions.OverridesRegionName))

        ' add header comments
        mTemp = New StringBuilder(pObject.GetHeader("FunctionHeader", "@@TOSTRINGCOMMENT", "ToString", mTemp.ToString, "This method provides a conversion from this type to a string.", 2, ""))
        mTemp = New StringBuilder(pObject.GetHeader("FunctionHeader", "@@EQUALSCOMMENT", "Equals", mTemp.ToString, "`This compares a supplied object to it's host object and returns TRUE if they're an exact match.", 2, ""))
        mTemp = New StringBuilder(pObject.GetHeader("FunctionHeader", "@@GETHASHCODECOMMENT", "GetHashCode", mTemp.ToString, "`This method returns the hash code for this type and is required to comply with best practice when overloading Equals.", 2, ""))
        mTemp = New StringBuilder(pObject.GetHeader("FunctionHeader", "@@CLONECOMMENT", "Clone", mTemp.ToString, "`This method returns a copy of the class.", 2, ""))

        Return mTemp.ToString

    End Function

    ''' <summary>
    ''' Create Assert methods for the class
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function ProcessAsserts(ByVal pType As TypeObject, ByVal pObject As GenerationObject) As String
        ' Asserts are built from the first field only.
        Return pObject.CreateAssert(pType.Fields(0), GetPropertyMethodName(pType))
    End Function

#Region " Types specific code "

    ''' <summary>
    ''' Process the Fields into datatypes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateDataTypeInfo(ByVal pObject As GenerationObject)

        ' Every database of the server gets an empty TypeCollection before any of them is typed.
        ' CheckNameInOtherDBs reads the other databases' Types, so they must exist and hold
        ' nothing from an earlier run.
        For Each NetServer As Server In mServers
            For Each db As Database In NetServer.DatabaseCollection
                db.Types = New TypeCollection
            Next
            CreateDataTypeInfo(NetServer, pObject)
        Next

    End Sub

    ''' <summary>
    ''' Process the Fields into datatypes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateDataTypeInfo(ByRef pServer As Server, ByVal pObject As GenerationObject)

        ' get the cross database relationships from the server
        For Each db As Database In pServer.DatabaseCollection

            ' for every field in the database for tables
            For Each Table As Table In db.Tables
                ' BaseObject must be set before each call, because ProcessFieldDataTyping reads
                ' the fields and object name from pObject. Tables, views and stored functions are
                ' all typed before the relationship pass, which looks up their types.
                pObject.BaseObject = Table
                ProcessFieldDataTyping(db, pObject, pServer)
            Next

            ' for every field in the database for views
            For Each View As ServersDLL.DataLayer.View In db.Views
                pObject.BaseObject = View
                ProcessFieldDataTyping(db, pObject, pServer)
            Next

            ' for every field in the database for stored procedures
            For Each SProc As StoredFunction In db.StoredFunctions
                pObject.BaseObject = SProc
                ProcessFieldDataTyping(db, pObject, pServer)
            Next

            ' for every field in the database for relationships
            Dim RelationshipLeftField As Field
            Dim RelationshipRightField As Field
            For Each mRel As Relationship In db.Relationships
                RelationshipLeftField = Nothing
                RelationshipRightField = Nothing
                If Not db.Tables.FindByName(mRel.LeftTable) Is Nothing Then
                    If Not db.Tables.FindByName(mRel.LeftTable).Fields.FindByName(mRel.LeftField) Is Nothing Then
                        RelationshipLeftField = db.Tables.FindByName(mRel.LeftTable).Fields.FindByName(mRel.LeftField)
                    End If
                End If
                If Not db.Tables.FindByName(mRel.RightTable) Is Nothing Then
                    If Not db.Tables.FindByName(mRel.RightTable).Fields.FindByName(mRel.RightField) Is Nothing Then
                        RelationshipRightField = db.Tables.FindByName(mRel.RightTable).Fields.FindByName(mRel.RightField)
                    End If
                End If

                ' If both ends resolve and match, the left field joins the right field's existing
                ' type. If only the left end resolves, it is typed through ProcessField. If the
                ' left end is missing, the relationship is skipped.
                If Not RelationshipRightField Is Nothing AndAlso Not RelationshipLeftField Is Nothing AndAlso CheckFieldsAreTheSame(RelationshipRightField, RelationshipLeftField) Then

                    ProcessRelatedField(RelationshipLeftField, db, RelationshipRightField)

                ElseIf Not RelationshipLeftField Is Nothing Then

                    pObject.BaseObject = db.Tables.FindByName(mRel.LeftTable)
                    ProcessField(RelationshipLeftField, db, pObject)

                End If
            Next

            ' now specifically look for criss crossing link tables and ensure the original tables fields are processed
            For Each Table As Table In db.Tables

                pObject.BaseObject = Table

                ' For a link table, each field gets a copy named Name & "Original". The copy is
                ' added to the type that already holds the original field, so both ends of the
                ' link share one type.
                If pObject.BaseObjectType = "Table" AndAlso pObject.IsLinkTable(pObject.BaseObject) = True Then
                    For Each mField As Field In Table.Fields
                        Dim NewField As New Field(mField.Name & "Original", mField.Type, mField.Length, mField.Precision, mField.Scale, mField.DefaultValue, mField.IsNullable, mField.IsPrimaryKey, mField.IsIdentity, mField.IsKey, mField.Description, mField.UserType, mField.SQLName)
                        NewField.Table = pObject.ObjectName
                        db.Types.FindType(mField.Name, Table.Name).Fields.Add(NewField)

                    Next
                End If

            Next

        Next db

        ' set the object back into the field as we its got the relationship stuff init'ed
        mObject = pObject


    End Sub

    ''' <summary>
    ''' Ensure the GenerationObject has the type template
    ''' </summary>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Sub CreateTypeTemplate(ByVal pObject As GenerationObject)
        ' The template file must sit next to the host executable as TypeTemplate.xml.
        mTemplate = pObject.GetTemplate(Application.StartupPath & "\TypeTemplate.xml")
    End Sub

    ''' <summary>
    ''' Get the Member Variable's name
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function GetPropertyMethodName(ByVal pType As TypeObject) As String
        ' All generated names for a type come from the first field added to it.
        Return pType.Fields(0).Name
    End Function

    ''' <summary>
    ''' Get the Member Variable's name
    ''' </summary>
    ''' <param name="pType">The server which the current type belongs</param>
    ''' <param name="pObject">The server which the current type belongs</param>
    ''' <remarks></remarks>
    Private Function GetMemberVariableName(ByVal pType As TypeObject, ByVal pObject As GenerationObject) As String
        ' Member prefix, then variable prefix, then property name. Example: "m", "str" and "Name"
        ' give "mstrName".
        Return mOptions.CodeGenerationOptions.MemberVariablePrefix & pObject.GetVariablePrefix(pType) & GetPropertyMethodName(pType)
    End Function

    ''' <summary>
    ''' Creates the data type for this field
    ''' </summary>
    ''' <param name="pField">The server which the current type belongs</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateDataTypeForField(ByVal pField As Field, ByVal pObject As GenerationObject, ByVal pSufix As String) As TypeObject

        Dim TempFieldCollection As New FieldCollection
        ' This writes the current object's name into the field's Table. FindType looks types up by
        ' field name and table, so later lookups depend on it.
        pField.Table = pObject.ObjectName
        TempFieldCollection.Add(pField)

        ' Without a user type (Type equals UserType) the name comes from the field, otherwise from
        ' the user type, so columns sharing a user type share one wrapper. Example: UserType
        ' "Email", suffix "2" gives "Email2Type". The type counts as nullable when the field is
        ' nullable or has a non-blank default.
        If pField.Type = pField.UserType Then
            Return New TypeObject(pField.Name & pSufix & "Type", _
                                  pField.Length, _
                                  pField.Precision, _
                                  pField.Scale, _
                                  pObject.GetTypeString(pField.Type), _
                                  pField.MinLength, _
                                  pField.MaxLength, _
                                  pField.IsNullable Or Not pField.DefaultValue.Trim = "", _
                                  "", _
                                  TempFieldCollection)
        Else
            Return New TypeObject(pField.UserType & pSufix & "Type", _
                                            pField.Length, _
                            pField.Precision, _
                            pField.Scale, _
                            pObject.GetTypeString(pField.Type), _
                            pField.MinLength, _
                            pField.MaxLength, _
                                            pField.IsNullable Or Not pField.DefaultValue.Trim = "", _
                                            "", _
                                            TempFieldCollection)
        End If
    End Function

    ''' <summary>
    ''' Goes through each field and either adds it to an existing datatype
    ''' or creates a new one
    ''' </summary>
    ''' <param name="pDatabase">The database object that is to be updated with the field</param>
    ''' <param name="pObject">The current server object to process fields from</param>
    ''' <remarks></remarks>
    Private Function ProcessFieldDataTyping(ByRef pDatabase As Database, ByVal pObject As GenerationObject, ByVal pServer As Server)

        ' define vars
        Dim NewTypeName As String
        Dim FoundField As Boolean
        Dim Suffix As String = ""
        Dim CreatedType As TypeObject

        ' for every field in the object
        For Each mField As Field In pObject.Fields

            ' reset the suffix and the flag 
            Suffix = ""
            FoundField = False

            ' uniqueidentifier fields are never given a wrapper type.
            If mField.Type = "uniqueidentifier" Then

                ' we forget about GUIDS

            Else

                ' while we've not asserted a datatype object for this field
                While FoundField = False

                    ' if the type name is the same as the user type name then look in the predefined data type.
                    If mField.Type = mField.UserType Then

                        ' build the type name from the field name
                        NewTypeName = mField.Name & Suffix & "Type"

                        ' get the type name direct
                        If mField.IsKey Then
                            Exit While
                        Else
                            CreatedType = pDatabase.Types.FindByName(NewTypeName)
                        End If

                    Else

                        ' else built the type name from the user type name
                        NewTypeName = mField.UserType & Suffix & "Type"

                        ' get the type name direct
                        CreatedType = pDatabase.Types.FindByName(NewTypeName)

                    End If

                    ' Checked before the local lookup: if this name, with the current suffix, is
                    ' already a type in another database of the same server, the suffix is bumped.
                    ' This keeps type names unique across a server's databases.
                    If CheckNameInOtherDBs(pServer, pDatabase, mField, Suffix) = True Then

                        ' increment the suffix
                        Suffix = Str(Val(Suffix) + 1).Trim

                    ElseIf CreatedType Is Nothing Then

                        ' we have not made a dataype for this yet so make one
                        CreatedType = CreateDataTypeForField(mField, pObject, Suffix)
                        pDatabase.Types.Add(CreatedType)

                        ' finish processing this fields and move to the next field
                        FoundField = True

                    ElseIf CheckFieldsAreTheSame(CreatedType, mField) = True Then

                        ' we've found a datatype to fit so just return
                        CreatedType.Fields.Add(mField)

                        ' finish processing this fields and move to the next field
                        FoundField = True

                    Else

                        ' increment the suffix
                        Suffix = Str(Val(Suffix) + 1).Trim

                    End If

                End While

            End If

        Next
    End Function

    Private Function CheckNameInOtherDBs(ByVal pServer As Server, ByVal pDatabase As Database, ByVal pField As Field, ByVal pExtension As String) As Boolean
        Dim TempDB As Database
        For Each TempDB In pServer.DatabaseCollection
            If TempDB.ID <> pDatabase.ID Then
                If pField.Type = pField.UserType Then
                    If Not TempDB.Types.FindByName(pField.Name & pExtension & "Type") Is Nothing Then
                        Return True
                    End If
                Else
                    If Not TempDB.Types.FindByName(pField.UserType & pExtension & "Type") Is Nothing Then
                        Return True
                    End If
                End If
            End If
        Next TempDB
        Return False
    End Function

    ''' <summary>
    ''' Check if this type object is valid for this field
    ''' </summary>
    ''' <param name="pType">Type object to check</param>
    ''' <param name="pField">Field to check</param>
    ''' <returns>Returns true if they are the same</returns>
    ''' <remarks></remarks>
    Private Function CheckFieldsAreTheSame(ByVal pType As TypeObject, ByVal pField As Field) As Boolean

        ' return nothing
        If Not pType Is Nothing Then

            ' check if types are the same
            If Not pType.Fields.Item(0).Type = pField.Type Then
                Return False
            End If

            ' check if usertypes are the same
            If Not pType.Fields.Item(0).UserType = pField.UserType Then
                Return False
            End If

            ' check if lengths are the same
            If Not pType.Fields.Item(0).Length = pField.Length Then
                Return False
            End If

            ' check if mins are the same
            If Not pType.Fields.Item(0).MinLength = pField.MinLength Then
                Return False
            End If

            ' check if maxs are the same
            If Not pType.Fields.Item(0).MaxLength = pField.MaxLength Then
                Return False
            End If

            ' check if nulls are the same
            If Not pType.Fields.Item(0).IsNullable = pField.IsNullable Then
                Return False
            End If

            ' they must be
            Return True

        Else

            ' no type object
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Adds a field to the type object used by the related right field
    ''' </summary>
    ''' <param name="pField">Field to check</param>
    ''' <remarks></remarks>
    Private Sub ProcessField(ByVal pField As Field, ByRef pDatabase As Database, ByVal pObject As GenerationObject)

        Dim NewTypeName As String
        Dim FoundField As Boolean
        Dim Suffix As String = ""
        Dim CreatedType As TypeObject

        ' reset the suffix and the flag 
        Suffix = ""
        FoundField = False

        ' uniqueidentifier fields are never given a wrapper type.
        If pField.Type = "uniqueidentifier" Then

            ' we forget about Guids

        Else

            ' while we've not asserted a datatype object for this field
            While FoundField = False

                ' if the type name is the same as the user type name then look in the predefined data type.
                If pField.Type = pField.UserType Then

                    ' build the type name from the field name
                    NewTypeName = pField.Name & Suffix & "Type"

                    ' get the type name direct
                    CreatedType = pDatabase.Types.FindByName(NewTypeName)

                Else

                    ' else built the type name from the user type name
                    NewTypeName = pField.UserType & Suffix & "Type"

                    ' get the type name direct
                    CreatedType = pDatabase.Types.FindByName(NewTypeName)

                End If


                ' Unlike ProcessFieldDataTyping, an existing type with this name is never
                ' compared. The suffix is bumped until the name is free, and then the relationship
                ' partner's type is tried first. The free name is used only when a new type has to
                ' be created.
                If CreatedType Is Nothing Then

                    ' look for the type used at the other end of a relationship
                    CreatedType = GetCorrectDatatype(pField, pDatabase, pObject)

                    ' add it
                    If CreatedType Is Nothing Then
                        ' we have not made a dataype for this yet so make one
                        CreatedType = CreateDataTypeForField(pField, pObject, Suffix)
                        pDatabase.Types.Add(CreatedType)
                    Else
                        CreatedType.Fields.Add(pField)
                    End If

                    ' finish processing this fields and move to the next field
                    FoundField = True

                Else

                    ' increment the suffix
                    Suffix = Str(Val(Suffix) + 1).Trim

                End If
            End While

        End If

    End Sub

    ''' <summary>
    ''' Adds a relatioship link
    ''' </summary>
    ''' <param name="pField">Field to check</param>
    ''' <remarks></remarks>
    Private Sub ProcessRelatedField(ByVal pField As Field, ByVal pDatabase As Database, ByVal pRightField As Field)

        ' find the type that was used in the right field
        ' add the left field (we presume that any other fields will already be in the type object)
        pDatabase.Types.FindType(pRightField.Name, pRightField.Table).Fields.Add(pField)

    End Sub

    ''' <summary>
    ''' Check if these two fields are the same
    ''' </summary>
    ''' <param name="pLeftField">First field to check</param>
    ''' <param name="pRightField">Field to check</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckFieldsAreTheSame(ByVal pLeftField As Field, ByVal pRightField As Field) As Boolean

        ' check if lengths are the same
        If Not pRightField.Length = pLeftField.Length Then
            Return False
        End If

        ' check if types are the same
        If Not pRightField.Type = pLeftField.Type Then
            Return False
        End If

        ' check if usertypes are the same
        If Not pRightField.UserType = pLeftField.UserType Then
            Return False
        End If

        ' check if lengths are the same
        If Not pRightField.Length = pLeftField.Length Then
            Return False
        End If

        ' check if mins are the same
        If Not pRightField.MinLength = pLeftField.MinLength Then
            Return False
        End If

        ' check if maxs are the same
        If Not pRightField.MaxLength = pLeftField.MaxLength Then
            Return False
        End If

        ' check if nulls are the same
        If Not pRightField.IsNullable = pLeftField.IsNullable Then
            Return False
        End If

        ' they must be
        Return True

    End Function

    ''' <summary>
    ''' Get the datatype for the field specific to where it's being referred to
    ''' </summary>
    ''' <param name="pField">field to return data type for</param>
    ''' <param name="pDatabase">The current object to process from</param>
    ''' <returns>A datatype object for this field</returns>
    ''' <remarks></remarks>
    Private Function GetCorrectDatatype(ByVal pField As Field, ByVal pDatabase As Database, ByVal pObject As GenerationObject) As TypeObject

        ' look for a relationship where this field is the main table
        Dim mNewField As Field
        ' Takes the first relationship where pField is the left end and the right table and field
        ' both resolve. If none exists, mNewField stays Nothing and no type is returned.
        For Each mRel As Relationship In pDatabase.Relationships

            ' if this is the relationship for that field then get the type from the other end
            If mRel.LeftField = pField.Name AndAlso mRel.LeftTable = pField.Table AndAlso Not pDatabase.Tables.FindByName(mRel.RightTable) Is Nothing AndAlso Not pDatabase.Tables.FindByName(mRel.RightTable).Fields.FindByName(mRel.RightField) Is Nothing Then
                mNewField = pDatabase.Tables.FindByName(mRel.RightTable).Fields.FindByName(mRel.RightField)
                Exit For
            End If
        Next

        ' did we find the field ?
        If mNewField Is Nothing Then

            ' nable to find the correct type to refer to so just exit here leaving the first typename as is
            Return Nothing

        Else

            ' firstly look for a relationship where this field is the linked table
            Dim NewField As Field
            ' Second hop: find another relationship whose right end is that same field and whose
            ' left end differs in both field name and table. If its left field matches pField,
            ' pField shares that field's type. Only the first relationship found in the first loop
            ' is followed.
            For Each mRel As Relationship In pDatabase.Relationships

                ' if this is the relationship for that field then get the type from the other end
                If mRel.RightField = mNewField.Name _
                AndAlso mRel.RightTable = mNewField.Table _
                AndAlso Not mRel.LeftField = pField.Name _
                AndAlso Not mRel.LeftTable = pField.Table _
                AndAlso Not pDatabase.Tables.FindByName(mRel.LeftTable) Is Nothing _
                AndAlso Not pDatabase.Tables.FindByName(mRel.LeftTable).Fields.FindByName(mRel.LeftField) Is Nothing Then


                    ' get a temp field and test that its correct
                    NewField = pDatabase.Tables.FindByName(mRel.LeftTable).Fields.FindByName(mRel.LeftField)
                    If CheckFieldsAreTheSame(pField, NewField) = True Then
                        ' FindType can return Nothing. The caller then treats it as no match and
                        ' creates a new type.
                        Return pDatabase.Types.FindType(NewField.Name, NewField.Table)
                    End If

                End If
            Next

        End If

    End Function

#End Region

#End Region

End Class
