using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;

using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Storage
{
	/// <summary>
	/// Interface for getting progress of import and upload operations.
	/// *** NOTE *** You normally should not deal with these methods directly.  Use the methods of IProgressUI.
	/// These methods are part of the progress control object that is only useful when handling
	/// large documents that will be downloaded in chunks. Since IProgressUI is *NOT* thread-safe
	/// it will have to do its work in callbacks to this object, which will occur on a per-chunk basis.
	/// This object's individual callbacks might also be invoked in 2 different threads,
	/// so protect appropriately.
	/// </summary>
	public partial class ProjectWiseProgressControl
	:
	Common.IProgressControl
	,
	IDisposable
	{
		static ProjectWiseProgressControl()
		{
			m_lock = new SemaphoreSlim(1, 1);
		}

		/// <param name="progressUI">Progress bar wrapper</param>
		/// <param name="downloadType">Indicates if the PW operation is an Import or Document Open</param>
		public unsafe ProjectWiseProgressControl(IProgressUI progressUI, Common.ImportDownloadType downloadType)
		{
			m_progressUI = progressUI;
			m_currentStageId = Guid.Empty;
			m_hProgress = (void*)IntPtr.Zero;
			m_totalTransferred = 0;
			m_totalSize = 0;
			m_downloadType = downloadType;
			m_stages = new Dictionary<Guid, ProgressStage>();
			m_obtainedLock = false;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private void OnDispose()
		{
			IDisposable disposable = m_progressUI as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
			DestroyProgressHandle();
		}

		public virtual void EndStep(System.Guid stageId)
		{
			var totalSize = m_totalSize;
			m_progressUI.SetProgress(stageId, (ulong) totalSize, (ulong) totalSize);
			DestroyProgressHandle();
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public virtual bool WasCanceled()
		{
			return m_progressUI.WasCanceled();
		}

		public virtual void SetProgress(Guid stageId, long bytesSent, long totalBytes)
		{
			m_totalTransferred = bytesSent;
			m_totalSize = totalBytes;
			m_progressUI.SetProgress(stageId, (ulong) bytesSent, (ulong) totalBytes);
		}

		public virtual void SetCancellationListener(ICancellationListener listener)
		{
			m_progressUI.SetCancellationListener(listener);
		}

		public virtual void ShowProgress()
		{
			m_progressUI.Show();
		}

		public virtual unsafe void ResetForNext()
		{
			if (null != m_hProgress)
			{
				NativeMethods.aaApi_ProgressControlResetForNextObject(m_hProgress);
			}
		}

		public void IncrementBytes(long bytes)
		{
			m_totalTransferred += bytes;
			m_progressUI.SetProgress(m_currentStageId, (ulong) m_totalTransferred, (ulong) m_totalSize);
		}

		private unsafe void DestroyProgressHandle()
		{
			if (m_obtainedLock)
			{
				m_lock.Release();
				m_obtainedLock = false;
			}
			if (null != m_hProgress)
			{
				NativeMethods.aaApi_ProgressControlDestroy(m_hProgress);
				m_hProgress = (void*)IntPtr.Zero;
			}
		}

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				this.OnDispose();
			}
		}

		private IProgressUI m_progressUI;
		private Guid m_currentStageId;
		unsafe void* m_hProgress;
		private long m_totalTransferred;
		private long m_totalSize;
		private ImportDownloadType m_downloadType;
		private Dictionary<Guid, ProgressStage> m_stages;
		private static SemaphoreSlim m_lock;
		private bool m_obtainedLock;
	}
}
