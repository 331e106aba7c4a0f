using System;
using System.IO;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.Storage.Blob;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
	internal class SyncSnapshotOldState : IDisposable
	{
		private CloudBlockBlob m_blob;

		private Func<CloudBlockBlob> m_refreshBlobFunc;
		private string m_snapshot;

		public bool IsSaved => null != m_blob;

		/// <summary>
		/// Saves the state.  
		/// </summary>
		public async Task SaveState(CloudBlockBlob bb, Func<CloudBlockBlob> refreshBlobFunc)
		{
			m_blob = bb;
			m_refreshBlobFunc = refreshBlobFunc;

			if (!bb.Exists()) m_snapshot = "";
			else m_snapshot = await bb.DownloadTextAsync().ConfigureAwait(false);
		}

		public void Dispose(Boolean retry)
		{
			try
			{
				using (var stream = new StreamWriter(m_blob.OpenWrite()))
				{
					stream.Write(m_snapshot);
				}
			}
			catch
			{
				if (retry)
				{
					// Undocumented feature:  a blob needs to be refreshed before trying to
					// write to blob again.
					m_blob = m_refreshBlobFunc();
					Dispose(false);
				}
			}
		}

		public void Dispose()
		{
			if (m_snapshot == null) return;
			Dispose(true);
			m_snapshot = null;
		}

		internal void MarkFinished()
		{
			// Mark snapshot to be deleted on clean up
			m_snapshot = null;
		}
	}
}
