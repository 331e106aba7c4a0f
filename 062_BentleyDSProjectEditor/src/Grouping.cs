namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// How the relations view groups the usages: by master drawing, source drawing, project or data shortcut
    /// </summary>
    public enum Grouping
    {
        ByMaster,
        BySource,
        ByProject,
        ByDataShortcut
    }
}
