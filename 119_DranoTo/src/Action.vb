''' <summary>
''' Contract for a step that runs on a design map between a from and a to name, stores its
''' ActionAnswer, has a display name and legacy object type, and moves among named actions.
''' </summary>
Public Interface Action
    Function ExecuteAction(ByVal in_designMap As KNDesignMap, ByVal in_from As String, ByVal in_to As String) As ActionAnswer
    Sub Finish()
    Function GetActionAnswer() As ActionAnswer
    Sub SetActionAnswer(ByVal in_actionAns As ActionAnswer)
    Function GetDisplayName() As String
    Function GetLegacyObjectType() As KNLegacyObjectType
    Sub SetLegacyObjectType(ByVal in_legacyObjectType As KNLegacyObjectType, ByVal in_setupData As String)
    Function GetNext() As Short
    Sub SetNavigation(ByVal in_actionNameList() As String)
    Sub ShowResult(ByVal in_from As String, ByVal in_to As String)
End Interface
