namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// An object of state container to hold the results from a propagation operation.
    /// </summary>
    internal class PropagationResult
    {
        /// <summary>
        /// Constructor, sets initial values for attributes.
        /// </summary>
        /// <param name="foundDistrRecId">ID of the primary distrib of the space(only distribs can be primary).</param>
        /// <param name="hadChangedAssignments">If true, the assignments of the space have been changed, otherwise not.</param>
		public PropagationResult(ulong? foundDistrRecId, bool hadChangedAssignments)
        {
            HadChangedAssignments = hadChangedAssignments;
            FoundDistrRecId = foundDistrRecId;
        }

        /// <summary>
        /// Space record ID of distrib that would have been updated if target were a distrib.
        /// </summary>
        public ulong? FoundDistrRecId { get; private set; }

        /// <summary>
        /// If true, assignments have been changed, otherwise not.
        /// </summary>
        public bool HadChangedAssignments { get; private set; }
    }
}
