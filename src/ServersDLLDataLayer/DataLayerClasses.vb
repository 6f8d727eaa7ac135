''' <summary>
''' Enumerations naming join kinds, stored-procedure kinds, generated application kinds and server
''' load modes, where many members are aliases that share a value with an earlier member, so a value
''' converts back to text under one name only.
''' </summary>
Public Enum JoinType
    InnerJoin
    LeftOuterJoin
    RightOuterJoin
    FullOuterJoin
    TypeLeftJoin = LeftOuterJoin
End Enum

''' <summary>
''' Every alias equals Insert, Update, Delete or Review, so they compare equal; the default value 0
''' is UnKnown.
''' </summary>
Public Enum PROCTYPE
    UnKnown
    Insert
    Update
    Delete
    Review
    SQLALL
    eInsert = Insert
    eUpdate = Update
    eDelete = Delete
    eSelect = Review
    BaseInsert = Insert
    BaseUpdate = Update
    BaseDelete = Delete
    BaseSelect = Review
    InsertProc = Insert
    UpdateProc = Update
    DeleteProc = Delete
    SelectProc = Review
    GetProc = Review
    Create = Insert
    Retrieve = Review
End Enum

''' <summary>
''' UnKnown is last (3), so an unset value reads as Windows.
''' </summary>
Public Enum GeneratedAppType
    Windows
    Web
    WebService
    UnKnown
    WinForms = Windows
    WindowsApplication = Windows
    ASPX_Files = Web
    ASMX_Files = WebService
    WebServices = WebService
End Enum

''' <summary>
''' No member has value 1.
''' </summary>
Public Enum LoadServerType
    NoLoad = 0
    LoadFromXML = 2
    File = NoLoad
    XML = LoadFromXML
End Enum
