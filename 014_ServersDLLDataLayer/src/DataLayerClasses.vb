Public Enum JoinType
    ''' <summary>
    ''' InnerJoin is 0, so it is the default of an unset value.
    ''' </summary>
    InnerJoin
    LeftOuterJoin
    RightOuterJoin
    FullOuterJoin
End Enum

Public Enum PROCTYPE
    UnKnown
    Insert
    Update
    Delete
    Review
End Enum

Public Enum GeneratedAppType
    Windows
    Web
    WebService
    UnKnown
End Enum

Public Enum LoadServerType
    ''' <summary>
    ''' NoLoad is 0, so it is the default of an unset value.
    ''' </summary>
    NoLoad = 0
    LoadFromXML = 2
End Enum
