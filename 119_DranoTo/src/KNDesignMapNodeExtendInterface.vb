''' <summary>
''' Declares paired Extend and TrimExtend operations, each taking the KNDesignMapNode to act on.
''' </summary>
Public Interface KNDesignMapNodeExtendInterface
    Sub Extend(in_designMapNode As KNDesignMapNode)
    Sub TrimExtend(in_designMapNode As KNDesignMapNode)
End Interface
