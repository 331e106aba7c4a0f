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
    ' the states of a map under the consistency check (082's FrmDesignCheck), values of their own
    DOC_OUT_OF_DATE
    DOC_CHECKED_OUT
    DXP_NEWER_FILE_CHECKED_OUT
    DXP_OLDER_FILE_CHECKED_OUT
    SUCCESS_BOTH_CHK_IN
    FAIL
End Enum
