namespace ConnectIntegration.Ui {
    using System;

    /// <summary>
    /// Defines accessors for getting and setting the desired Connect associate on the object to provide association for.
    /// </summary>
    public interface IBentleyConnectAssociate
    {
        /// <summary>
        /// Gets or sets the ID of the associated ProjectWise Connect project.
        /// </summary>
        /// <value>
        /// The ID of the associated project, or <see langword="null" />.
        /// </value>
        Guid? ConnectProjectId { get; set; }

        /// <summary>
        /// Validate new connectAssociate and commit changes if validation succeeds.
        /// </summary>
        /// <returns>
        /// <see langword="true" /> if validation was successful and changes were committed; otherwise, <see langword="false" />
        /// </returns>
        bool CommitChanges();

        /// <summary>
        /// Discards the changes.
        /// </summary>
        void RevertChanges();
    }
}
