''' <summary>
''' Values are numbered from 0 in order, so inserting a member shifts every later value.
''' </summary>
Public Enum KNDesignMapLoadStatus
    Invalid
    Alien
    CopyInProject
    ForeignCopy
    ForeignMoved
    Valid
    MissingFile
    InvalidFile
    NeedAttention
    Unknown
End Enum
