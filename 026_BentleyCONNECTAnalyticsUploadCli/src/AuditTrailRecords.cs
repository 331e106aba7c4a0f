namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System.Collections.Generic;

    /// <summary>
    /// A class that implements IAuditUploadItem, representing a collection of RevisionRecords for a datasource.
    /// </summary>
    public class AuditTrailRecords : IAuditUploadItem
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public AuditTrailRecords(string datasourceId, IList<RevisionRecord> revisionRecords)
        {
            this.DatasourceId = datasourceId;
            this.RevisionRecords = revisionRecords;
        }

        /// <summary>
        /// Self-explanatory.
        /// </summary>
        public string DatasourceId { get; private set; }

        /// <summary>
        /// RevisionRecords property.
        /// </summary>
        public IList<RevisionRecord> RevisionRecords { get; private set; }

        /// <summary>
        /// Returns number of records in collection.
        /// </summary>
        /// <returns></returns>
        public int GetCount()
        {
            if (this.RevisionRecords == null)
            {
                return 0;
            }

            return this.RevisionRecords.Count;
        }
    }
}
