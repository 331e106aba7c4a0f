namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Implement base class from Resources.Designer.cs with static integration to
    /// <see cref="ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources" />.
    /// </summary>
    internal class HistoryStrings : Properties.Resources
    {
    }
}
