' Holds every code-generator setting in one object and saves it to, or restores it from, an XML
' options file. Six option groups (regions, namespaces, SQL, code, interface and application
' version) each sit in their own object beside four plain settings: language, project name, error
' sending and target version. SaveXML writes the four plain settings as <option> elements, adds
' each group's GetXML output, and passes the text to WriteFile. LoadFromXML reads any file whose
' root is <options> and routes each <option> to the matching property by its id text. Clone and
' Equals walk the same ten members so that copies can be made and compared.
Imports System.Xml
Imports System.Text
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports Generator.OptionConverters

Namespace GeneratorOptions
    Public Class GeneratorOptions

        ''' <summary>
        ''' Each group starts as a new object, so an instance built without a file already has a
        ''' target for every option that LoadFromXML fills in.
        ''' </summary>
        Private mvarGenerateRegions As GenerateRegions = New GenerateRegions
        Private mvarSQLGenerateOptions As SQLGenerateOptions = New SQLGenerateOptions
        Private mvarCodeGenerateOptions As CodeGenerateOptions = New CodeGenerateOptions
        Private mvarUIGenerateOptions As UIGenerateOptions = New UIGenerateOptions
        ''' <summary>
        ''' Has no initializer, so it stays Nothing until it is set or loaded; SaveXML then writes
        ''' an empty value, because VB concatenates Nothing as an empty string.
        ''' </summary>
        Private mvarLanguage As String
        Private mvarApplicationVersion As ApplicationVersion = New ApplicationVersion
        Private mvarNamespaces As NameSpaces = New NameSpaces
        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so CleanString is never reached with
        ''' Nothing through this default.
        ''' </summary>
        Private mvarProjectName As String = ""
        ''' <summary>
        ''' Stays True unless a "send errors" option or the setter turns it off.
        ''' </summary>
        Private mvarSendErrorsToRFG As Boolean = True
        ''' <summary>
        ''' Holds the Version property's value and keeps this default when the file has no "version"
        ''' option.
        ''' </summary>
        Private mvarDefaultVersion As String = ".Net 2003"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' If the file does not exist, or cannot be parsed as XML, LoadFromXML returns quietly and
        ''' the defaults remain; any other load failure escapes this constructor as the wrapped
        ''' exception.
        ''' </summary>
        Public Sub New(ByVal OptionsFile As String)
            MyBase.New()
            LoadFromXML(OptionsFile)

        End Sub

        ''' <summary>
        ''' The attributes only affect a PropertyGrid or other designer. The TypeConverter is what
        ''' the grid asks for when editing this string; code that sets Version directly bypasses it.
        ''' </summary>
        <Browsable(True), [ReadOnly](False), CategoryAttribute("Generation Options"), _
                DefaultValue(""), TypeConverter(GetType(VersionList)), _
                DescriptionAttribute("This is the version of .Net the generated code will based upon")> _
        Public Property Version() As String
            Get
                Return mvarDefaultVersion
            End Get
            Set(ByVal Value As String)
                mvarDefaultVersion = Value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as Version: the LanguageList converter is used only by a property grid, and
        ''' the stored value is the bare string.
        ''' </summary>
        <BrowsableAttribute(True), [ReadOnlyAttribute](False), _
                DescriptionAttribute("This is the language that .Net generated code will based upon"), _
                CategoryAttribute("Generation Options"), TypeConverter(GetType(LanguageList)), _
                DefaultValueAttribute("")> _
        Public Property Language() As String
            Get
                Return mvarLanguage
            End Get
            Set(ByVal Value As String)
                mvarLanguage = Value
            End Set
        End Property

        ''' <summary>
        ''' ReadOnly(True) on this and the other group properties stops a property grid from
        ''' assigning a new object; code can still call the setter, and Clone relies on that.
        ''' </summary>
        <DefaultValueAttribute(""), [ReadOnlyAttribute](True), BindableAttribute(False), _
                BrowsableAttribute(True), _
                DescriptionAttribute("Options for setting region names"), _
                DesignOnlyAttribute(False), _
                CategoryAttribute("Generation Options")> _
        Public Property Regions() As GenerateRegions
            Get
                Return mvarGenerateRegions
            End Get
            Set(ByVal Value As GenerateRegions)
                mvarGenerateRegions = Value
            End Set
        End Property

        <DescriptionAttribute("Options for setting namespaces"), [ReadOnlyAttribute](True), BindableAttribute(False), _
                DefaultValue(""), BrowsableAttribute(True), _
                DesignOnlyAttribute(False), CategoryAttribute("Generation Options")> _
        Public Property Namespaces() As NameSpaces
            Get
                Return mvarNamespaces
            End Get
            Set(ByVal Value As NameSpaces)
                mvarNamespaces = Value
            End Set
        End Property

        <CategoryAttribute("Generation Options"), [ReadOnlyAttribute](True), BindableAttribute(False), BrowsableAttribute(True), _
                DesignOnlyAttribute(False), DefaultValue(""), _
           DescriptionAttribute("Options for SQL generation")> _
        Public Property SQLGenerationOptions() As SQLGenerateOptions
            Get
                Return mvarSQLGenerateOptions
            End Get
            Set(ByVal Value As SQLGenerateOptions)
                mvarSQLGenerateOptions = Value
            End Set
        End Property

        <DefaultValue(""), [ReadOnlyAttribute](True), CategoryAttribute("Generation Options"), _
           BindableAttribute(False), BrowsableAttribute(True), _
           DesignOnlyAttribute(False), _
           DescriptionAttribute("Options for code generation in .Net based code")> _
        Public Property CodeGenerationOptions() As CodeGenerateOptions
            Get
                Return mvarCodeGenerateOptions
            End Get
            Set(ByVal Value As CodeGenerateOptions)
                mvarCodeGenerateOptions = Value
            End Set
        End Property

        <BrowsableAttribute(True), [ReadOnlyAttribute](True), CategoryAttribute("Generation Options"), _
                DescriptionAttribute("Options for interface generation"), DesignOnlyAttribute(False), _
                BindableAttribute(False), DefaultValueAttribute("")> _
        Public Property InterfaceGenerationOptions() As UIGenerateOptions
            Get
                Return mvarUIGenerateOptions
            End Get
            Set(ByVal Value As UIGenerateOptions)
                mvarUIGenerateOptions = Value
            End Set
        End Property

        <DescriptionAttribute("These options are for setting the application version"), Browsable(True), _
        DesignOnlyAttribute(False), [ReadOnlyAttribute](True), BindableAttribute(False), DefaultValue(""), _
        CategoryAttribute("Generation Options")> Public Property ApplicationVersion() As ApplicationVersion
            Get
                Return mvarApplicationVersion
            End Get
            Set(ByVal Value As ApplicationVersion)
                mvarApplicationVersion = Value
            End Set
        End Property



        ''' <summary>
        ''' Browsable(False) hides the project name from a property grid, so it can only be set from
        ''' code or from the options file.
        ''' </summary>
        <DescriptionAttribute("This is the project name"), BindableAttribute(False), [ReadOnlyAttribute](True), _
        BrowsableAttribute(False), DesignOnlyAttribute(False), CategoryAttribute("Generation Options"), _
        DefaultValue("")> Public Property ProjectName() As String
            Get
                Return mvarProjectName
            End Get
            Set(ByVal Value As String)
                ' Every assignment is normalised. For example, " My Project-1 " is trimmed to "My
                ' Project-1" and saved as "My_Project_1".
                mvarProjectName = CleanString(Value, "P")
            End Set
        End Property

        ''' <summary>
        ''' BindableAttribute(True) is the only data-binding flag set to True among these
        ''' properties; the value is a plain Boolean with no validation.
        ''' </summary>
        <CategoryAttribute("Generation Options"), DefaultValueAttribute(""), BrowsableAttribute(True), _
        [ReadOnlyAttribute](False), DesignOnlyAttribute(False), BindableAttribute(True), _
        DescriptionAttribute("Send errors to the RFG Error Reporting service")> _
                Public Property SendErrorsToRFG() As Boolean
            Get
                Return mvarSendErrorsToRFG
            End Get
            Set(ByVal Value As Boolean)
                mvarSendErrorsToRFG = Value
            End Set
        End Property


        'Save XML options file
        Public Sub SaveXML(ByVal OptionsFile As String)
            ' Starts as Nothing; the first &= treats it as an empty string, so no explicit initial
            ' value is needed.
            Dim f_XML As String


            ' No line break follows the opening tag, so the first option shares its line. XML
            ' parsing ignores this layout.
            f_XML &= "<options>"

            ' These four id strings must match the Case labels in LoadFromXML exactly; renaming
            ' one on either side stops that setting from loading.
            f_XML &= vbTab & "<option><id>default language</id><value>" & mvarLanguage & "</value></option>" & vbNewLine
            f_XML &= vbTab & "<option><id>project name</id><value>" & mvarProjectName & "</value></option>" & vbNewLine
            ' Boolean.ToString gives "True" or "False", which is the only form the Boolean.Parse
            ' call on load accepts.
            f_XML &= vbTab & "<option><id>send errors</id><value>" & mvarSendErrorsToRFG.ToString & "</value></option>" & vbNewLine
            f_XML &= vbTab & "<option><id>version</id><value>" & mvarDefaultVersion & "</value></option>" & vbNewLine

            ' The group fragments are appended in a fixed order, but loading does not depend on
            ' that order, because each option is matched only by its id.
            f_XML &= mvarCodeGenerateOptions.GetXML

            f_XML &= mvarNamespaces.GetXML

            f_XML &= mvarGenerateRegions.GetXML

            f_XML &= mvarSQLGenerateOptions.GetXML

            f_XML &= mvarUIGenerateOptions.GetXml

            f_XML &= mvarApplicationVersion.GetXml

            f_XML &= "</options>"


            ' The whole document is built in memory first, and the file is written in a single
            ' call.
            WriteFile(OptionsFile, f_XML)
        End Sub

        'Load XML options file
        Public Sub LoadFromXML(ByVal OptionsFile As String)

            ' Works in place: options found in the file overwrite the current values, and anything
            ' the file omits keeps its existing value.
            Dim f_objDoc As Xml.XmlDocument = New Xml.XmlDocument
            Dim f_objNodeList As XmlNodeList
            ' One converter instance serves all five colour options in the loop below.
            Dim f_objColorConverter As New ColorConverter
            Dim f_objNode As XmlNode

            Try

                'Does the options file exist?

                If File.Exists(OptionsFile) = False Then Exit Sub

                ' With no resolver, Load does not fetch external DTDs or entities named in the
                ' file, so reading depends on the local file alone.
                f_objDoc.XmlResolver = Nothing

                Try
                    ' A file that exists but is not well-formed XML is treated like a missing one:
                    ' the method returns and no option changes.
                    f_objDoc.Load(OptionsFile)
                Catch ex As Exception
                    Exit Sub
                End Try

                ' The relative path is evaluated from the document node, so only <option> elements
                ' directly under a root named <options> are read; any other root yields an empty
                ' list.
                f_objNodeList = f_objDoc.SelectNodes("options/option")

                If f_objNodeList Is Nothing Then
                    Exit Sub
                End If

                ' Options are applied in document order. If an id appears twice, the later value
                ' wins, and ids matching no Case are skipped without error.
                For Each f_objNode In f_objNodeList

                    Select Case f_objNode.SelectSingleNode("id").InnerText

                        Case "use regions"
                            ' CBool accepts "True"/"False" and numeric text, so "1" gives True and
                            ' "0" gives False; other text such as "yes" throws and goes to the
                            ' outer Catch.
                            mvarGenerateRegions.UseRegions = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "constructor region name"
                            mvarGenerateRegions.ConstructorRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "destructor region name"
                            mvarGenerateRegions.DestructorRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "member variable region name"
                            mvarGenerateRegions.MemberVariableRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "properties region name"
                            mvarGenerateRegions.PropertiesRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "methods region name"
                            mvarGenerateRegions.MethodRegionName = f_objNode.SelectSingleNode("value").InnerText

                        Case "asserts region name" : mvarGenerateRegions.AssertsRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "overrides region name" : mvarGenerateRegions.OverridesRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "event handler region name" : mvarGenerateRegions.EventHandlerRegionName = f_objNode.SelectSingleNode("value").InnerText
                        Case "constants region name" : mvarGenerateRegions.ConstantsRegionName = f_objNode.SelectSingleNode("value").InnerText

                        ' The namespace group's options are routed here. The "use namespaces" flag
                        ' goes to the property spelled UseNamesSpaces.
                        Case "use namespaces" : mvarNamespaces.UseNamesSpaces = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "data access layer namespace" : mvarNamespaces.DataAccessLayerNameSpace = f_objNode.SelectSingleNode("value").InnerText
                        Case "data layer namespace" : mvarNamespaces.DataLayerNameSpace = f_objNode.SelectSingleNode("value").InnerText
                        Case "types namespace" : mvarNamespaces.TypesNameSpace = f_objNode.SelectSingleNode("value").InnerText
                        Case "facia layer namespace" : mvarNamespaces.FaciaLayerNameSpace = f_objNode.SelectSingleNode("value").InnerText

                        ' SQL generation flags and object-name prefixes are plain assignments,
                        ' apart from the CBool conversions on the boolean ones.
                        Case "sql apply defaults" : mvarSQLGenerateOptions.ApplyDefaultsToNullParameters = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "only use keys" : mvarSQLGenerateOptions.OnlyUseKeysAsSelectFilters = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "table prefix" : mvarSQLGenerateOptions.TablePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "function prefix" : mvarSQLGenerateOptions.FunctionPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "view prefix" : mvarSQLGenerateOptions.ViewPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "procedure prefix" : mvarSQLGenerateOptions.ProcedurePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "insert procedure prefix" : mvarSQLGenerateOptions.InsertProcedurePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "update procedure prefix" : mvarSQLGenerateOptions.UpdateProcedurePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "delete procedure prefix" : mvarSQLGenerateOptions.DeleteProcedurePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "select procedure prefix" : mvarSQLGenerateOptions.SelectProcedurePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "generate select" : mvarSQLGenerateOptions.GenerateSelectProcedures = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "generate insert" : mvarSQLGenerateOptions.GenerateInsertProcedures = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "generate update" : mvarSQLGenerateOptions.GenerateUpdateProcedures = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "generate delete" : mvarSQLGenerateOptions.GenerateDeleteProcedures = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "use variable prefix with parameters" : mvarSQLGenerateOptions.UseVariablePrefixForParameters = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "use procedures" : mvarSQLGenerateOptions.UseProcedures = CBool(f_objNode.SelectSingleNode("value").InnerText)

                        ' Each SQL data type has its own prefix option, and the value text is
                        ' stored as read, including an empty string.
                        Case "sql char prefix" : mvarSQLGenerateOptions.CharPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql varchar prefix" : mvarSQLGenerateOptions.VarcharPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql text prefix" : mvarSQLGenerateOptions.TextPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql nchar prefix" : mvarSQLGenerateOptions.NcharPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql ntext prefix" : mvarSQLGenerateOptions.NTextPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql nvarchar prefix" : mvarSQLGenerateOptions.NVarcharPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql unique identifier prefix" : mvarSQLGenerateOptions.UniqueIdentifierPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql datetime prefix" : mvarSQLGenerateOptions.DateTimePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql small date time prefix" : mvarSQLGenerateOptions.SmallDateTimePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql int prefix" : mvarSQLGenerateOptions.IntPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql small int prefix" : mvarSQLGenerateOptions.SmallIntPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql tiny int prefix" : mvarSQLGenerateOptions.TinyIntPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql big int prefix" : mvarSQLGenerateOptions.BigIntPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql bit prefix" : mvarSQLGenerateOptions.BitPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql money prefix" : mvarSQLGenerateOptions.MoneyPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql real prefix" : mvarSQLGenerateOptions.RealPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql float prefix" : mvarSQLGenerateOptions.FloatPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql small money prefix" : mvarSQLGenerateOptions.SmallMoneyPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql decimal prefix" : mvarSQLGenerateOptions.DecimalPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql numeric prefix" : mvarSQLGenerateOptions.NumericPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql binary prefix" : mvarSQLGenerateOptions.BinaryPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "sql varbinary prefix" : mvarSQLGenerateOptions.VarBinaryPrefix = f_objNode.SelectSingleNode("value").InnerText

                        ' Code-generation settings, where the text values are the per-type
                        ' prefixes for generated variables.
                        Case "username" : mvarCodeGenerateOptions.GenerationUserName = f_objNode.SelectSingleNode("value").InnerText
                        Case "use comments" : mvarCodeGenerateOptions.UseCommentHeaders = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "use types" : mvarCodeGenerateOptions.UseTypes = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "object prefix" : mvarCodeGenerateOptions.ObjectPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "string prefix" : mvarCodeGenerateOptions.StringPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "int16 prefix" : mvarCodeGenerateOptions.Int16Prefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "int32 prefix" : mvarCodeGenerateOptions.Int32Prefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "int64 prefix" : mvarCodeGenerateOptions.Int64Prefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "single prefix" : mvarCodeGenerateOptions.SinglePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "double prefix" : mvarCodeGenerateOptions.DoublePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "byte prefix" : mvarCodeGenerateOptions.BytePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "boolean prefix" : mvarCodeGenerateOptions.BooleanPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "date prefix" : mvarCodeGenerateOptions.DatePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "member variable prefix" : mvarCodeGenerateOptions.MemberVariablePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "enum variable prefix" : mvarCodeGenerateOptions.EnumPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "use derive parameters" : mvarCodeGenerateOptions.UseDeriveParameters = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "use remoting" : mvarCodeGenerateOptions.UseRemoting = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "link prefix" : mvarCodeGenerateOptions.LinkPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "create converters" : mvarCodeGenerateOptions.CreateConverters = CBool(f_objNode.SelectSingleNode("value").InnerText)

                        ' The four plain settings written by SaveXML are read back here.
                        Case "default language" : mvarLanguage = f_objNode.SelectSingleNode("value").InnerText
                        ' This writes the field directly, so CleanString does not run on a project
                        ' name that comes from the file.
                        Case "project name" : mvarProjectName = f_objNode.SelectSingleNode("value").InnerText
                        ' Boolean.Parse is stricter than the CBool used elsewhere: it accepts only
                        ' "True" or "False" (ignoring case and surrounding spaces), so "1" throws
                        ' here.
                        Case "send errors" : mvarSendErrorsToRFG = Boolean.Parse(f_objNode.SelectSingleNode("value").InnerText)
                        Case "version" : mvarDefaultVersion = f_objNode.SelectSingleNode("value").InnerText

                        ' Interface prefixes are plain strings. The colour options below go
                        ' through the ColorConverter instead.
                        Case "menu prefix" : mvarUIGenerateOptions.MenuPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "text box prefix" : mvarUIGenerateOptions.TextBoxPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "grid prefix" : mvarUIGenerateOptions.GridPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "image prefix" : mvarUIGenerateOptions.ImagePrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "button prefix" : mvarUIGenerateOptions.ButtonPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "form prefix" : mvarUIGenerateOptions.FormPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "logo filename" : mvarUIGenerateOptions.LogoFilename = f_objNode.SelectSingleNode("value").InnerText
                        ' ConvertFromString accepts a colour name such as "Red" or a component
                        ' list such as "255, 0, 0"; the result is cast to System.Drawing.Color.
                        Case "logo transparency colour" : mvarUIGenerateOptions.LogoTransparencyColour = DirectCast(f_objColorConverter.ConvertFromString(f_objNode.SelectSingleNode("value").InnerText), System.Drawing.Color)
                        Case "alternating grid item colour" : mvarUIGenerateOptions.AlternatingGridItemColour = DirectCast(f_objColorConverter.ConvertFromString(f_objNode.SelectSingleNode("value").InnerText), System.Drawing.Color)
                        Case "grid caption colour" : mvarUIGenerateOptions.GridCaptionColour = DirectCast(f_objColorConverter.ConvertFromString(f_objNode.SelectSingleNode("value").InnerText), System.Drawing.Color)
                        Case "date picker prefix" : mvarUIGenerateOptions.DatePickerPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "label prefix" : mvarUIGenerateOptions.LabelPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "show guids" : mvarUIGenerateOptions.ShowGUIDsinInterface = CBool(f_objNode.SelectSingleNode("value").InnerText)
                        Case "combo box prefix" : mvarUIGenerateOptions.ComboBoxPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "check box prefix" : mvarUIGenerateOptions.CheckBoxPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "background colour" : mvarUIGenerateOptions.BackgroundColour = DirectCast(f_objColorConverter.ConvertFromString(f_objNode.SelectSingleNode("value").InnerText), System.Drawing.Color)
                        Case "button colour" : mvarUIGenerateOptions.ButtonColour = DirectCast(f_objColorConverter.ConvertFromString(f_objNode.SelectSingleNode("value").InnerText), System.Drawing.Color)
                        Case "horizontal scroll bar prefix" : mvarUIGenerateOptions.HorizontalScrollBarPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "vertical scroll bar prefix" : mvarUIGenerateOptions.VerticalScrollBarPrefix = f_objNode.SelectSingleNode("value").InnerText
                        Case "panel prefix" : mvarUIGenerateOptions.PanelPrefix = f_objNode.SelectSingleNode("value").InnerText

                        ' CShort limits each version part to -32768..32767. A value like "40000"
                        ' overflows and throws, and non-numeric text throws as well.
                        Case "major version" : mvarApplicationVersion.Major = CShort(f_objNode.SelectSingleNode("value").InnerText)
                        Case "minor version" : mvarApplicationVersion.Minor = CShort(f_objNode.SelectSingleNode("value").InnerText)
                        Case "build version" : mvarApplicationVersion.Build = CShort(f_objNode.SelectSingleNode("value").InnerText)
                        Case "private version" : mvarApplicationVersion.Private = CShort(f_objNode.SelectSingleNode("value").InnerText)


                    End Select

                Next

            Catch ex As Exception
                ' Any failure after the file has loaded ends up here. That includes a missing id
                ' or value child, and a CBool, CShort or colour that cannot convert. Options
                ' applied before the failing one keep their new values. The original exception is
                ' passed on as the inner exception.
                Throw New Exception("Could not load options XML: " & ex.Message, ex)
            End Try

        End Sub

        'Write out the options file
        Private Sub WriteFile(ByVal FileName As String, ByVal FileContent As String)

            ' FileMode.Create replaces an existing file completely, so a shorter new document
            ' leaves no old bytes at the end.
            Dim f_objFileStream As FileStream =
                New FileStream(FileName, FileMode.Create)

            ' Encoding.UTF8 keeps every character, so a region name "Méthodes" is saved as
            ' written. A file with no declaration is read back as UTF-8.
            f_objFileStream.Write(Encoding.UTF8.GetBytes(FileContent), 0, Encoding.UTF8.GetByteCount(FileContent))

            ' Close flushes the bytes and releases the file so that LoadFromXML can open it later.
            f_objFileStream.Close()
        End Sub

        ''' <summary>
        ''' Builds the same group fragments, in the same order, that SaveXML appends, but without
        ''' the &lt;options&gt; wrapper or the four plain settings.
        ''' </summary>
        Private Function GetXML() As String
            Dim f_xml As String

            f_xml &= mvarCodeGenerateOptions.GetXML()
            f_xml &= mvarNamespaces.GetXML()
            f_xml &= mvarGenerateRegions.GetXML()
            f_xml &= mvarSQLGenerateOptions.GetXML()
            f_xml &= mvarUIGenerateOptions.GetXml
            f_xml &= mvarApplicationVersion.GetXml

            Return f_xml

        End Function

#Region " Clone and Equality "

        ''' <summary>
        ''' Produces an independent copy: each option group is copied through its own Clone, and the
        ''' plain values are assigned through the public setters.
        ''' </summary>
        Public Function Clone() As GeneratorOptions

            Dim newObj As GeneratorOptions = New GeneratorOptions

            newObj.ApplicationVersion = mvarApplicationVersion.Clone
            newObj.CodeGenerationOptions = mvarCodeGenerateOptions.Clone
            newObj.InterfaceGenerationOptions = mvarUIGenerateOptions.Clone
            newObj.Language = mvarLanguage
            ' Reads the group through the Namespaces property, which returns the same field that
            ' the other lines use directly.
            newObj.Namespaces = Namespaces.Clone
            ' Going through the ProjectName setter runs CleanString again. Its output holds only
            ' ASCII letters, digits and underscores, so a name that already came through the
            ' setter is copied unchanged.
            newObj.ProjectName = mvarProjectName
            newObj.Regions = mvarGenerateRegions.Clone
            newObj.SQLGenerationOptions = mvarSQLGenerateOptions.Clone
            newObj.SendErrorsToRFG = mvarSendErrorsToRFG
            newObj.Version = mvarDefaultVersion

            Return newObj

        End Function

        ''' <summary>
        ''' Compares all ten members and stops at the first difference. Because the parameter is
        ''' typed GeneratorOptions, this overloads Object.Equals rather than overriding it, so calls
        ''' with an Object-typed argument use reference equality.
        ''' </summary>
        Public Function Equals(ByVal Value As GeneratorOptions) As Boolean

            If Value.ApplicationVersion.Equals(mvarApplicationVersion) = False Then Return False
            If Value.CodeGenerationOptions.Equals(mvarCodeGenerateOptions) = False Then Return False
            If Value.InterfaceGenerationOptions.Equals(mvarUIGenerateOptions) = False Then Return False
            ' Reads as (Value.Language = mvarLanguage) = False. VB string comparison treats
            ' Nothing and "" as equal, so an unset language matches an empty one.
            If Value.Language = mvarLanguage = False Then Return False
            If Value.Namespaces.Equals(mvarNamespaces) = False Then Return False
            If Value.ProjectName = mvarProjectName = False Then Return False
            If Value.Regions.Equals(mvarGenerateRegions) = False Then Return False
            If Value.SendErrorsToRFG = mvarSendErrorsToRFG = False Then Return False
            If Value.SQLGenerationOptions.Equals(mvarSQLGenerateOptions) = False Then Return False
            If Value.Version = mvarDefaultVersion = False Then Return False

            Return True

        End Function

#End Region

        ''' <summary>
        ''' Maps each character to itself if it is an ASCII letter or digit and to an underscore
        ''' otherwise, so the result has the trimmed input's length. Mode does not affect the
        ''' output.
        ''' </summary>
        Private Function CleanString(ByVal Value As String, ByVal Mode As String) As String
            Dim i As Integer
            Dim f_strTempString As StringBuilder = New StringBuilder

            ' Trimming first keeps leading and trailing spaces from turning into underscores.
            Value = Value.Trim

            For i = 0 To Value.Length - 1

                ' Asc codes 48-57 are the digits 0-9, 97-122 are a-z, and 65-90 are A-Z. Anything
                ' else, including accented letters and the underscore itself, falls to the Else
                ' branch.
                If (Asc(Value.Substring(i, 1)) > 47 AndAlso
                    Asc(Value.Substring(i, 1)) < 58) OrElse
                    (Asc(Value.Substring(i, 1)) > 96 AndAlso
                    Asc(Value.Substring(i, 1)) < 123) OrElse
                    (Asc(Value.Substring(i, 1)) > 64 AndAlso
                    Asc(Value.Substring(i, 1)) < 91) Then
                    f_strTempString.Append(Value.Substring(i, 1))

                Else
                    ' An underscore comes out as an underscore again, which is why cleaning an
                    ' already-clean name changes nothing.
                    f_strTempString.Append("_")

                End If

            Next

            ' Input of only spaces trims to an empty string and returns an empty result.
            Return f_strTempString.ToString()

        End Function

    End Class
End Namespace
