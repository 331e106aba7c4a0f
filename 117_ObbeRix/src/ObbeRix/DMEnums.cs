namespace ObbeRix
{
    // The enumerations of the DM database layer that the items and DranoTo use; the native fragment
    // (Module1.cs) lost their definitions; the numbers are this build's own.

    public enum DMAccessObjectType
    {
        dmObjProject = 1,
        dmObjDesignMap = 2,
        dmObjDocument = 3
    }

    public enum DMAccessMemberType
    {
        dmMemberUser = 1,
        dmMemberGroup = 2,
        dmMemberUserList = 3
    }

    [System.Flags]
    public enum DMAccessRightFlags
    {
        dmNone = 0,
        dmRead = 1,
        dmWrite = 2,
        dmApprove = 4
    }

    public enum KeywordActionType
    {
        Keyword = 0,
        Link = 1,
        Status = 2
    }

    public enum ConditionType
    {
        Condition = 0,
        DynamicLook = 1
    }

    public enum ActionRecordType
    {
        Keyword = 0,
        Link = 1,
        Status = 2
    }

    /// <summary>Which links a closure follows: from a node to the nodes it affects, back to the nodes affecting it, or both.</summary>
    public enum ClosureType
    {
        AffectedBy = 0,
        Affecting = 1,
        Both = 2
    }
}
