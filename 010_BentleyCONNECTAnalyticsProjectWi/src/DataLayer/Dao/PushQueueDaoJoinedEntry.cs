/*
 * Bundles a push-queue row with its event-assignment row and its distribution-record row, so the
 * three can be passed around as one joined result.
 */
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
	/// <summary>
	/// Represents entries in data base table
	/// </summary>
	internal class PushQueueDaoJoinedEntry
	{
		/// <summary>
		/// The three rows are stored as given; none is checked for null.
		/// </summary>
		public PushQueueDaoJoinedEntry(PushQueueDaoEntry queueRow, EventAssignmentDaoEntry eventRow, DistributionRecordDaoEntry recordRow)
		{
			QueueRow = queueRow;
			EventRow = eventRow;
			RecordRow = recordRow;
		}

		public PushQueueDaoEntry QueueRow { get; private set; }
		public EventAssignmentDaoEntry EventRow { get; private set; }
		public DistributionRecordDaoEntry RecordRow { get; private set; }
	}
}
