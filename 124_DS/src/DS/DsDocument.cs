using System;
using System.Collections.Generic;

using PWIntegratorNet;

namespace DS
{
	[Serializable]
	public class DsDocument : IDisposable
	{
		#region Constructors and destructors
		private DsDocument() { }
		~DsDocument() { Dispose(false); }

		internal DsDocument(PWProvider pProvider, DocType eDocType)
		{
			m_pProvider = pProvider;
			m_eDocType = eDocType;

			// set polling intervals
			m_Polling.TimeToWait = Configuration.CentralFilePollingInterval;

			// subscribe for events
			m_Polling.documentChanged += new PWPollingSet.DocumentChangedEventHandler(this.Polling_documentChanged);

            // create delayed checkin object
            m_oDelayedCheckinPerformer = new DelayedCheckinPerformer(this, Configuration.DelayedCheckinInterval, Configuration.DelayedCheckinTimeout);
            m_oDelayedCheckinPerformer.FileUnlockTimeoutEvent += new EventHandler(this.FileUnlockTimeoutHandler);
        }

		#endregion
		#region Public properties

		/// <summary>
		/// Stores unique ID for the document.
		/// </summary>
		public long DocID
		{
			get { return m_lDocID; }
			set { m_lDocID = value; }
		}

		public IntPtr AppID
		{
			get { return m_pAppID; }
			set { m_pAppID = value; }
		}

		/// <summary>
		/// Document path in Revit.
		/// On open informating is updating for work dir
		/// </summary>
		public string AppFilePath
		{
			get { return m_sAppFilePath; }
			set
			{
				m_sAppFilePath = value;
				string sWorkDirPath = DocStorage.Instance.GetWorkDirPath(m_sAppFilePath, m_eDocType);
				if ("" != sWorkDirPath)
				{
					m_sWorkDirFilePath = sWorkDirPath;
				}
			}
		}

		/// <summary>
		/// DocumentODMAID - string
		/// </summary>
		public string DocumentODMAID
		{
			get { return m_sDocumentODMAId; }
			set { m_sDocumentODMAId = value; }
		}

        /// <summary>
        /// Actual ODMA id of the document stored on the DMS server
        /// </summary>
        public string ServerMoniker
        {
            get
            {
                if (string.IsNullOrEmpty(m_sServerMoniker))
                {
                    m_sServerMoniker = m_pProvider.GetDocumentMoniker(DocumentODMAID); ;

                }
                return m_sServerMoniker;
            }
        }

		/// <summary>
		/// Path of copy location on local drive
		/// On setup of this field informating is updating for application file path
		/// </summary>
		public string WorkDirFilePath
		{
			get { return m_sWorkDirFilePath; }
			set
			{
				m_sWorkDirFilePath = value;
				string sAppPath = DocStorage.Instance.GetAppPath(m_sWorkDirFilePath, m_eDocType);
				if ("" != sAppPath)
				{
					m_sAppFilePath = sAppPath;
				}
			}
		}

        /// <summary>
        /// Whether the file can be opened readonly
        /// </summary>
        public bool IsReadOnly
        {
            get { return m_bIsReadOnly; }
            set { m_bIsReadOnly = value; }
        }

        /// <summary>
        /// Whether the file can be opened in write mode
        /// No setter for this property is in this version
        /// </summary>
        public bool IsWritable
        {
            get
            {
                if (!m_bIsWritableChecked && !String.IsNullOrEmpty(m_sDocumentODMAId))
                {
                    m_bIsWritableChecked = true;
                    m_bIsWritable = m_pProvider.FileCanBeWritten(m_sDocumentODMAId);
                }
                return m_bIsWritable;
            }
        }

		// Is document open in Revit
		public bool IsOpenInRevit
		{
			get { return (AppID != IntPtr.Zero); }
		}
		public bool IsRemote
		{
			get { return m_bIsRemote; }
			set { m_bIsRemote = value; }
		}
		public bool IsNew
		{
			get { return m_bIsNew; }
			set { m_bIsNew = value; }
		}

		public bool IsResolveLinksDialogShownOnOpen
		{
			get { return m_bIsResolveLinksDialogShownOnOpen; }
			set { m_bIsResolveLinksDialogShownOnOpen = value; }
		}

		public bool WritingPermissionDocuments
		{
			get { return m_bWritingPermissionDocuments; }
			set { m_bWritingPermissionDocuments = value; }
		}

		/// <summary>
		/// while the check-in thread opens the permission documents to see if they are locked (kept apart from
		/// WritingPermissionDocuments, which another thread may save and restore meanwhile)
		/// </summary>
		internal bool CheckingPermissionDocuments { get; set; }

		/// <summary>
		/// Allows filtering some events
		/// </summary>
		public bool Disposed
		{
			get { return m_bDisposed; }
		}

		/// <summary>
		/// Returns the document type
		/// </summary>
		public DocType DocType
		{
			get { return m_eDocType; }
		}

		/// <summary>
		/// Forces this document to become a Central File. Should be used after creation and writing.
		/// </summary>
		public void MakeCentral()
		{
			m_eDocType = DocType.CentralFile;
			Logger.WriteTrace("Document became Central File: " + AppFilePath);
		}

		/// <summary>
		/// Returns collection of Permission documents. Makes sense for Central file only.
		/// </summary>
		internal System.Collections.ArrayList PermissionDocs
		{
			get { return m_PermissionDocs; }
		}

		#endregion
		#region Events, subscriptions and event handling

		/// <summary>
		/// Arguments for localcopy saving event
		/// </summary>
		public class LocalCopySavingToCentralEventArgs : EventArgs
		{
			public DsDocument Localcopy;
			public DsDocument Centralfile;
			public LocalCopySavingToCentralEventArgs(DsDocument oLocalcopy, DsDocument oCentralfile)
			{
				Localcopy = oLocalcopy;
				Centralfile = oCentralfile;
			}
		}
		public delegate void LocalCopySavingToCentralEventHandler(object sender, LocalCopySavingToCentralEventArgs e);
		/// <summary>
		/// This event is raised when local copy is being saved to central
		/// </summary>
		public event LocalCopySavingToCentralEventHandler LocalCopySavingToCentral;

		/// <summary>
		/// Returns associated central file for local copy document
		/// </summary>
		public DsDocument CentralFile
		{
			get { return m_CentralFile; }
			set
			{
				if (DocType.LocalCopy != DocType)
				{
					Logger.WriteWarning("Attempt to setup not central file to non local copy document");
				}

				if (DocType.CentralFile != value.DocType)
				{
					Logger.WriteWarning("Attempt to setup not central file as central");
				}

				if (null != m_CentralFile)
				{
					Logger.WriteError("Attempt to setup not central file to local copy where central file already set");
					throw new System.Exception("Central file cannot be reassigned");
				}
				if (null != value)
				{
					Logger.WriteTrace("Central file: " + value.AppFilePath + " is set for document: " + AppFilePath);
				}

				// store reference to central file
				m_CentralFile = value;

				// subscribe to central file events
				m_CentralFile.SaveToCentral += new SaveToCentralEventHandler(CentralFile_SaveToCentral);
				m_CentralFile.ReloadLatest += new ReloadLatestEventHandler(CentralFile_ReloadLatest);
			}
		}

		/// <summary>
		/// Event handler for reload latest event
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void CentralFile_ReloadLatest(object sender, EventArgs e)
		{
			using (new DS.Logger())
			{
			}
		}

		/// <summary>
		/// Event handler for central file central saving event
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void CentralFile_SaveToCentral(object sender, EventArgs e)
		{
			using (new DS.Logger())
			{
				if (DocType.LocalCopy != DocType)
				{
					Logger.WriteError("allowed for local copy only");
					throw new System.Exception("allowed for local copy only");
				}

				DsDocument doc = sender as DsDocument;
				if ((null == doc) || (doc != CentralFile))
				{
					Logger.WriteError("Wrong central file");
					return;
				}

				if (null != this.LocalCopySavingToCentral)
				{
					LocalCopySavingToCentral(this, new LocalCopySavingToCentralEventArgs(this, doc));
				}
			}
		}

		/// <summary>
		/// Arguments for work shared file event
		/// </summary>
		public class WorkSharedFileChangedEventArgs : EventArgs
		{
			public DsDocument ChangedDoc;
			public WorkSharedFileChangedEventArgs(DsDocument oChangedDoc)
			{
				ChangedDoc = oChangedDoc;
			}
		}
		public delegate void WorksharedFileChangedEventHandler(object sender, WorkSharedFileChangedEventArgs e);

		/// <summary>
		/// This event is raised when workshared file is changed on project wise
		/// </summary>
		public event WorksharedFileChangedEventHandler WorksharedFileChanged;
		public class WorkSharedFileLockedEventArgs : EventArgs
		{
			public DsDocument ChangedDoc;
			public bool IsLocked;
			public WorkSharedFileLockedEventArgs(DsDocument oChangedDoc, bool bIsLocked)
			{
				ChangedDoc = oChangedDoc;
				IsLocked = bIsLocked;
			}
		}
		public delegate void WorksharedFileLockedEventHandler(object sender, WorkSharedFileLockedEventArgs e);
		/// <summary>
		/// This event is raised when workshared file is changed locked or unlocked
		/// </summary>
		public event WorksharedFileLockedEventHandler WorksharedFileLocked;
		#endregion

		#region Public methods
		/// <summary>
		/// Updates server copy of the document with saved server information and editable flag set to false
		/// </summary>
		public bool UpdateServerCopy(bool bShowCommentDlg, ARecType RecType)
		{
			using (new DS.Logger())
			{
				if (IsReadOnly)
				{
					return false;
				}

				if (DocType.Permission == DocType)
				{
					if (!UpdateCopyInWorkingDirectory())
					{
						Logger.WriteError("Cannot copy permission file " + WorkDirFilePath + " from application folder to PW workdir");
						return false;
					}
				}

				if ((DocType.CentralFile == DocType) && (false == IsReadOnly) && (true == IsOpenInRevit))
				{
					// Push permission files from application folder to PW workdir
					foreach (DsDocument satdoc in PermissionDocs)
					{
						satdoc.UpdateCopyInWorkingDirectory();
					}
				}

				WritingPermissionDocuments = true;
				if (m_pProvider.UpdateServerCopy(WorkDirFilePath, bShowCommentDlg))
				{
					AddAuditRecord(RecType);

					Logger.WriteTrace("Document server copy updated: " + WorkDirFilePath);
					WritingPermissionDocuments = false;
					return true;
				}

				Logger.WriteError("Updating server copy of " + WorkDirFilePath + " failed");
				WritingPermissionDocuments = false;
				return false;
			}
		}

		/// <summary>
		/// Spec: 2.3.1
		/// </summary>
		private void Close(bool bLeaveCopy)
		{
			using (new DS.Logger())
			{
				// stop remote event handling
				StopPolling();                      // Delays all closing processin
				StopReferencePolling();             // Delays all closing processin
				StopPermissionFileCheckInThread();  // Delays all closing processin

				// clean cache in case this object would not be disposed
				m_LocalReferenceCache = null;
				m_Polling = null;
				m_bRefPollingStopped = true;

				if (IsRemote && DocStorage.Instance.IsLoggedIn)
				{
					if (!this.IsReadOnly)
					{
						CheckIn(false,		// not silent
							bLeaveCopy,		// leave or not copy
							false,			// not forced
							false			// With comment dialog
							);
						return;
					}
					if (IsPermissionFilesWerentCheckedIn)
					{
						CheckinPermissionDocuments();
					}
					m_pProvider.CloseDocument(WorkDirFilePath);
					Dispose();
					return;
				}

				// otherwise
				Dispose();
			}
		}
		/// <summary>
		/// Spec: 2.3.1
		/// </summary>
		public void Close()
		{
			Close(false);
		}

		/// <summary>
		/// Spec: 2.3.1
		/// </summary>
		public void CloseLeaveCopy()
		{
			Close(true);
		}

		private void DisposeInternal()
		{
			try
			{
				// Check isn't needed; function is called only in Dispose(bool) and lock object is inside
				// separate funciton with test of recursive call; so we can check it here; but it's OK to leave
				if (m_bDisposingStarted) { return; }
				m_bDisposingStarted = true;

				if (null != CentralFile)
				{
					CentralFile.Close();
					m_CentralFile = null;
				}

				// stop remote event handling
				StopPolling();              // Note: Delays all closing processin
				StopReferencePolling();     // Note: Delays all closing processin

				// clean cache in case this object would not be disposed
				m_LocalReferenceCache = null;
				m_Polling = null;
				m_bRefPollingStopped = true;

				if (DocType.CentralFile == DocType)
				{
					foreach (DsDocument item in PermissionDocs)
					{
						item.Close();
					}
				}
				if (IsReadOnly || (!IsRemote))
				{
					m_oDelayedCheckinPerformer.Dispose();
					m_oDelayedCheckinPerformer = null;
					m_bDisposed = true;

					DocStorage.Instance.DeleteDocument(this);
				}
			}
			catch (Exception exc)
			{
				Logger.WriteError("Error on document dispose: " + exc.ToString());
			}
			m_bDisposed = true;
			Logger.WriteTrace("Document disposed: " + AppFilePath);
		}

		#region IDisposable Members

		/// <summary>
		/// Spec: 2.3.2
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			System.GC.SuppressFinalize(this);
		}

		#endregion
		#region IDisposable interface methods

		protected virtual void Dispose(bool disposing)
		{
			// If disposing equals true, dispose all managed and unmanaged resources.
			if (disposing)
			{
				// Dispose managed resources.
				DisposeInternal();
			}
		}

		#endregion

		/// <summary>
		/// Spec: 3.2.1, 3.2.2.
		/// </summary>
		/// <param name="bSilent"></param>
		/// <param name="bLeaveCopy"></param>
		/// <param name="bForcedCheckIn"></param>
		/// <param name="bWithComDlg"></param>
		public ErrStatus CheckIn(bool bSilent, bool bLeaveCopy, bool bForcedCheckIn, bool bWithComDlg)
		{
			using (new DS.Logger())
			{
				ErrStatus eResult = ErrStatus.Fail;
				if (IsReadOnly) { return ErrStatus.Fail; }

				if (null != m_oDelayedCheckinPerformer)
				{
					m_oDelayedCheckinPerformer.Stop();
				}

				if (DocType.Permission == DocType)
				{
					// Update working copy from application directory
					if (!UpdateCopyInWorkingDirectory())
					{
						return ErrStatus.Fail;
					}

					eResult = (ErrStatus)m_pProvider.UnlockDocument(DocumentODMAID, true);
					if (ErrStatus.OK == eResult)
					{
						IsReadOnly = true;
						Logger.WriteTrace("Document checked in: " + WorkDirFilePath);
					}
					else
					{
						Logger.WriteError("Document check in failed: " + WorkDirFilePath);
					}
					return eResult;
				}

				if ((DocType.CentralFile == DocType) && (false == IsReadOnly) && (true == IsOpenInRevit))
				{
					// Push permission files from application folder to PW workdir
					foreach (DsDocument satdoc in PermissionDocs)
					{
						satdoc.UpdateCopyInWorkingDirectory();
					}
				}

				// force app pointer to be released
				AppID = IntPtr.Zero;

				// check if the file is closed
				try
				{
					System.IO.FileStream fs =
						System.IO.File.Open(AppFilePath, System.IO.FileMode.Open,
						System.IO.FileAccess.Write, System.IO.FileShare.None);

					//  the file is unlocked, eventually it is CLOSED
					if ((fs != null) && (m_bDelayCheckIn == false)) // will try get lock immideately
					{
						fs.Close();
						if (DocType.CentralFile == DocType)
						{
							WritingPermissionDocuments = true;
						}

						if (m_pProvider.CheckIn(WorkDirFilePath, true, bSilent, bWithComDlg))
						{
							Logger.WriteTrace("Document checked in: " + WorkDirFilePath);
							if (DocType.CentralFile == DocType)
							{
								WritingPermissionDocuments = false;
								foreach (DsDocument permdoc in PermissionDocs)
								{
									permdoc.IsReadOnly = true;
								}
							}
							IsReadOnly = true;
							if (bLeaveCopy)
							{
								if (DocType.CentralFile == DocType)
								{
									// open document back - it is returned from checkin
									bool bWritable = false;
									bool bIsNew = false;
									m_pProvider.OpenDocumentReadWrite(DocumentODMAID, ref bWritable, true, ref bIsNew, false);
									DoCentralFileCheckin(true);
								}
								else
								{
									// open the file
									return (m_pProvider.OpenDocumentReadonly(DocumentODMAID, false) == "" ? ErrStatus.Fail : ErrStatus.OK);
								}
							}
							else
							{
								Dispose();
							}
						}
						else
						{
							Logger.WriteError("Check in failed for " + WorkDirFilePath);
							if (DocType.CentralFile == DocType)
							{
								foreach (DsDocument permdoc in PermissionDocs)
								{
									permdoc.IsReadOnly = true;
									permdoc.Dispose();
								}
								// Remove readonly permission docs from the list
								PermissionDocs.Clear();
								WritingPermissionDocuments = false;
							}
							IsReadOnly = true;
							return ErrStatus.Fail;
						}
						return ErrStatus.OK;
					}
					else if (null != fs)
					{
						// prevent running of EndFileUnlockWait
						fs.Close();
					}

					m_bDelayCheckIn = false;
					if (!bForcedCheckIn)
					{
						// start unlock wait
						Logger.WriteTrace("Checkin delayed for: " + AppFilePath);
						m_oDelayedCheckinPerformer.Start(bSilent, bLeaveCopy);
						return ErrStatus.OK;
					}
				}
				catch (Exception)
				{
					m_bDelayCheckIn = false;
					if (!bForcedCheckIn)
					{
						m_oDelayedCheckinPerformer.Start(bSilent, bLeaveCopy);
						Logger.WriteTrace("Started delayed check in of " + WorkDirFilePath);
						return ErrStatus.OK;
					}
				}
				Logger.WriteError("Check in failed for " + WorkDirFilePath);
				return ErrStatus.Fail;
			}
		}

		internal void FileUnlockTimeoutHandler(object sender, EventArgs args)
		{
			String sMessage = String.Format(LocalizedStrings.CheckinError, AppFilePath);
			System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow, sMessage, LocalizedStrings.GeneralDlgTitle);
			DocStorage.Instance.DeleteDocument(this);
			Logger.WriteTrace(sMessage);
		}

		/// <summary>
		/// Spec: 3.1.1.
		/// </summary>
		public ErrStatus LockDocument()
		{
			using (new DS.Logger())
			{
				ErrStatus eResult = ErrStatus.Fail;

				if (DocType.CentralFile == DocType)
				{
					bool prev = WritingPermissionDocuments;
					WritingPermissionDocuments = true;
					// Force creating satellites directory
					string sTemp = "";
					if (!m_pProvider.UpdateLocalCopy(DocumentODMAID, ref sTemp, true))
					{
						WritingPermissionDocuments = prev;
						Logger.WriteError("Failed to copy out document: " + DocumentODMAID);
						return ErrStatus.Fail;
					}

					eResult = (ErrStatus)m_pProvider.LockDocument(DocumentODMAID);
					if (ErrStatus.OK != eResult)
					{
						WritingPermissionDocuments = prev;
						Logger.WriteError("Failed to checkout document: " + DocumentODMAID);
						return eResult;
					}
					// update reference cache
					m_pProvider.UpdateReferenceCache(DocumentODMAID);

					//Checkout permission files
					foreach (DsDocument permdoc in PermissionDocs)
					{
						// Push data to the application folder directly
						permdoc.UpdateCopyInApplicationDirectory();
						// All permission files are to become writable and to be aquired
						permdoc.IsReadOnly = false;
					}
					IsReadOnly = false;

					WorksharedFileLocked(this, new WorkSharedFileLockedEventArgs(this, true));

					WritingPermissionDocuments = prev;
					Logger.WriteTrace("Document checked out: " + WorkDirFilePath);
					return eResult;
				}

				if (!IsReadOnly)
				{
					// nothing to do
					return ErrStatus.OK;
				}

				eResult = (ErrStatus)m_pProvider.LockDocument(DocumentODMAID);
				if (ErrStatus.OK == eResult)
				{
					Logger.WriteTrace("Document checked out: " + WorkDirFilePath);
					IsReadOnly = false;
				}
				else
				{
					Logger.WriteError("Cannot checkout document: " + WorkDirFilePath);
				}
				return eResult;
			}
		}

		/// <summary>
		/// Spec: 3.5.2.
		/// </summary>
		private bool UpdateCopyInWorkingDirectory()
		{
			if (DocType.Permission != DocType)
			{
				throw new System.Exception("Invalid document type");
			}
			// Copy data with System.IO
			try
			{
				System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(WorkDirFilePath));
				System.IO.File.Copy(AppFilePath, WorkDirFilePath, true);
				Logger.WriteTrace(WorkDirFilePath + " copied from application folder to PW workdir");
			}
			catch (Exception exc)
			{
				Logger.WriteTrace("Copying file " + WorkDirFilePath + " from application folder to PW workdir failed because " + exc.Message);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Spec: 3.5.2.
		/// </summary>
		private bool UpdateCopyInApplicationDirectory()
		{
			if (DocType.Permission != DocType)
			{
				throw new System.Exception("Invalid document type");
			}
			// Copy data with System.IO
			try
			{
				System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(AppFilePath));
				System.IO.File.Copy(WorkDirFilePath, AppFilePath, true);
				Logger.WriteTrace(WorkDirFilePath + " copied from PW workdir to application folder");
			}
			catch (Exception exc)
			{
				Logger.WriteError("Copying file " + WorkDirFilePath + " from PW workdir to application folder failed because " + exc.Message);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Spec: 3.2.1, 3.2.2.
		/// </summary>
		public bool PurgeLocalCopy()
		{
			if (IsReadOnly && m_pProvider.PurgeDocumentCopy(DocumentODMAID))
			{
				Logger.WriteTrace("Document local copy purged for: " + AppFilePath);
				return true;
			}
			return false;
		}

		/// <summary>
		/// Spec: 2.4.1, 2.4.2.
		/// </summary>
		public void UpdateBackups()
		{
			if (DocType.LocalCopy != DocType) { return; }
			Logger.WriteTrace("Updating backup folder for " + AppFilePath);

			bool prev = WritingPermissionDocuments;
			WritingPermissionDocuments = true;
			string sBackupLocal = System.IO.Path.GetDirectoryName(AppFilePath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(AppFilePath) + "_backup";
			Logger.WriteTrace("Local copy backup folder: " + sBackupLocal);
			string sBackupCentral = System.IO.Path.GetDirectoryName(CentralFile.AppFilePath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(CentralFile.AppFilePath) + "_backup";
			Logger.WriteTrace("Central File backup folder: " + sBackupCentral);
			if (!System.IO.Directory.Exists(sBackupLocal) || !System.IO.Directory.Exists(sBackupCentral))
			{
				Logger.WriteWarning("One of backup directories does not exist");
				WritingPermissionDocuments = prev;
				return;
			}

			string[] sArrLocal = System.IO.Directory.GetFiles(sBackupLocal);
			string[] sArrCentral = System.IO.Directory.GetFiles(sBackupCentral);

			System.Collections.ArrayList arrLocalFileNames = new System.Collections.ArrayList(0);

			foreach (string fn in sArrLocal)
			{
				arrLocalFileNames.Add(System.IO.Path.GetFileName(fn).ToLower());
			}

			System.Collections.ArrayList arrPermissionsFileNames = new System.Collections.ArrayList(0);
			arrPermissionsFileNames.AddRange(PermissionFiles.Files);

			foreach (string fnCentral in sArrCentral)
			{
				string working = System.IO.Path.GetFileName(fnCentral).ToLower();
				if (!arrLocalFileNames.Contains(working) &&
					!arrPermissionsFileNames.Contains(working) &&
					!(System.IO.Path.GetExtension(working) == ".slog"))
				{
					try
					{
						System.IO.File.Delete(sBackupCentral + "\\" + working);
						Logger.WriteTrace("Backup file deleted: " + working);
					}
					catch
					{
                        Logger.WriteError("Backup file delete error: " + working);
					}
				}
			}
			WritingPermissionDocuments = prev;
		}

		/// <summary>
		/// Adds audit record to document audit
		/// </summary>
		/// <param name="RecType">Audit record type</param>
		public void AddAuditRecord(ARecType RecType)
		{
			using (new DS.Logger())
			{
				string sAuditRecord = "";
				switch (RecType)
				{
					case ARecType.None: { return; }
					case ARecType.CreateLC: sAuditRecord = String.Format(LocalizedStrings.CreateLCAuditRec, System.Net.Dns.GetHostName()); break;
					case ARecType.LoadFromCF: sAuditRecord = String.Format(LocalizedStrings.LoadFromCFAuditRec, System.Net.Dns.GetHostName()); break;
					case ARecType.SaveToCF: sAuditRecord = String.Format(LocalizedStrings.SaveToCFAuditRec, System.Net.Dns.GetHostName()); break;
					case ARecType.CreateCF: sAuditRecord = String.Format(LocalizedStrings.CreateCFAuditRec, System.Net.Dns.GetHostName()); break;
				}
				m_pProvider.AddAuditRecord(DocumentODMAID, sAuditRecord);
			}
		}

		/// <summary>
		/// Spec: 2.4.3
		/// </summary>
		public bool SaveLocally()
		{
			using (new DS.Logger())
			{
				if (!IsRemote)
				{
					//
					// save references to local file with others
					//
					// Required for standalone operation
					SaveReferencesAttachedLocally();
					return true;
				}
				return m_pProvider.SaveDocument(DocumentODMAID);
			}
		}

		/// <summary>
		/// Spec: 2.4.4
		/// </summary>
		internal bool DeleteFromServer()
		{
			using (new DS.Logger())
			{
				Dispose();
				return m_pProvider.DeleteDocument(WorkDirFilePath);
			}
		}

		/// <summary>
		/// Spec: 3.5.1
		/// </summary>
		public bool CheckPermissionDocumentsExist(out bool bPermSetIsCorrupted)
		{
			String sFolder = "", sFilePrefix = "";
			bPermSetIsCorrupted = false;
			try
			{
				sFolder = System.IO.Path.GetDirectoryName(WorkDirFilePath) + "\\";
				sFilePrefix = System.IO.Path.GetFileNameWithoutExtension(WorkDirFilePath) + "_";
			}
			catch (Exception)
			{
				Logger.WriteError("CheckPermissionDocumentsExist: Failed to obtain permission files location");
				return false;
			}
			Int32 nCountExisting = 0;
			foreach (String item in PermissionFiles.Files)
			{
				String sDocPath = System.IO.Path.Combine(sFolder, sFilePrefix + item);
				if (DocStorage.Instance.IsDocumentExists(sDocPath))
				{
					++nCountExisting;
				}
			}

			// In case not all documents are present
			bPermSetIsCorrupted = ((PermissionFiles.Files.Length != nCountExisting) && (nCountExisting != 0));

			return (nCountExisting > 0);
		}

		/// <summary>
		/// Spec: 3.5.1
		/// </summary>
		public bool InitializePermissionDocuments(bool CreateNewDocumentsonDMS)
		{
			using (new DS.Logger())
			{
				if (PermissionDocs.Count > 0) { return true; }

				String sFolder = "", sFilePrefix = "";
				try
				{
					sFolder = System.IO.Path.GetDirectoryName(WorkDirFilePath) + "\\";
					sFilePrefix = System.IO.Path.GetFileNameWithoutExtension(WorkDirFilePath) + "_";
				}
				catch (Exception)
				{
					Logger.WriteError("InitializePermissionDocuments: Failed to obtain permission files location");
					return false;
				}

				bool prevPermissionWrting = WritingPermissionDocuments;
				WritingPermissionDocuments = true;
				foreach (String item in PermissionFiles.Files)
				{
					DsDocument dsSatDoc = null;
					String sOdmaID = "";
					String sDocWorkDirPath = "";

					if (CreateNewDocumentsonDMS)
					{
						dsSatDoc = DocStorage.Instance.CreateDocument(sFolder + sFilePrefix + item, DocType.Permission);
						if (null == dsSatDoc)
						{
							Logger.WriteError("Failed to create permission file on ProjectWise");
							WritingPermissionDocuments = prevPermissionWrting;
							return false;
						}
					}
					else
					{
						String sDocPath = System.IO.Path.Combine(sFolder, sFilePrefix + item);
						if (DocStorage.Instance.OpenDocumentReadOnly(sDocPath, ref sOdmaID, ref sDocWorkDirPath, true))
						{
							dsSatDoc = DocStorage.Instance.CreateDSDocument(DocType.Permission);
							dsSatDoc.WorkDirFilePath = sDocPath;
							dsSatDoc.IsReadOnly = true;
							dsSatDoc.IsRemote = true;
							dsSatDoc.DocumentODMAID = sDocWorkDirPath;
							dsSatDoc.UpdateCopyInApplicationDirectory();
						}
						else if (!DocStorage.Instance.IsDocumentExists(sDocPath))
						{
							Logger.WriteWarning("Permission file " + System.IO.Path.GetFileName(sDocPath) + " does not exist on server, upgrade required");
							continue;
						}
					}

					if (null != dsSatDoc)
					{
						PermissionDocs.Add(dsSatDoc);
						if (CreateNewDocumentsonDMS)
						{
							// add permission doc as satellite
							if (m_pProvider.AddSatelliteDocument(DocumentODMAID, dsSatDoc.DocumentODMAID) == false)
							{
								Logger.WriteError("Failed to add permission file as satellite document");
								WritingPermissionDocuments = prevPermissionWrting;
								return false;
							}
						}
					}
					else
					{
						Logger.WriteWarning("Cannot initialize permission file: " + item + " for central file: " + sFilePrefix);
						WritingPermissionDocuments = prevPermissionWrting;
						return false;
					}
				}
				WritingPermissionDocuments = prevPermissionWrting;
				return true;
			}
		}
		/// <summary>
		/// Spec: 3.6.1
		/// </summary>
		public void StartPolling(bool bRestart)
		{
			if (DocType.CentralFile != DocType)
			{
				throw new System.Exception("Attempt to start polling for non-Central File");
			}

			if (m_bDisposed || m_Polling == null)
			{
				Logger.WriteWarning("Attempt to start polling for disposed document " + AppFilePath);
				return;
			}

			m_Polling.Stop();
			if (bRestart)
				m_Polling.Clear();
			if (m_Polling.IsEmpty())
			{
				if (Configuration.CentralFilePollingInterval > 0)
				{
					if (Configuration.NotifyOwnershipChanged)
					{
						m_Polling.AddDocument(WorkDirFilePath);
						foreach (DsDocument permdoc in PermissionDocs)
						{
							m_Polling.AddDocument(permdoc.WorkDirFilePath);
						}
					}
					else
					{
						Logger.WriteTrace("Notifications for Central File operations on server are disabled for " + AppFilePath);
						return;
					}
				}
				else
				{
					Logger.WriteTrace("Central File polling is disabled for " + AppFilePath);
					return;
				}
			}

			m_Polling.Start();
			Logger.WriteTrace("Polling started for " + AppFilePath);
		}

		/// <summary>
		/// Sets up delayed checkin
		/// </summary>
		public void ScheduleCentralFileCheckin()
		{
			if (DocType.CentralFile != DocType)
			{
				Logger.WriteError("ScheduleCentralFileCheckin for non central file");
			}
			Logger.WriteTrace("CentralFile checkin is scheduled");
			m_centralFileCheckinScheduled = true;
		}


		/// <summary>
		/// Spec: 3.4.2, 3.4.3, 3.1.3
		/// Performs the central file (shared document in terms of PW) checkin in
		/// the case this file was checked out and was aquired by checkin performer 
		/// or when the file was checked in for other reasons
		/// </summary>
		public ErrStatus DoCentralFileCheckin(bool bSaveChanges)
		{
			using (new DS.Logger())
			{
				ErrStatus eResult = ErrStatus.Fail;
				if (DocType.CentralFile != DocType)
				{
					Logger.WriteError("DoCentralFileCheckin for non central file");
					return ErrStatus.Fail;
				}

				// Checkin permission files first
				WritingPermissionDocuments = true;
				eResult = CheckinPermissionDocuments(true, bSaveChanges);
				if (ErrStatus.OK != eResult)
				{
					Logger.WriteError("Central File check in failed - permission files can not be checked in");
					WritingPermissionDocuments = false;
					return eResult;
				}

				// After this invocation there will be perfectly persmission set state available
				WritingPermissionDocuments = false;
				IsPermissionFilesWerentCheckedIn = false;
				eResult = (ErrStatus)m_pProvider.UnlockDocument(DocumentODMAID, bSaveChanges);
				if (ErrStatus.OK == eResult)
				{
					IsReadOnly = true;
					Logger.WriteTrace("Central File has been checked in");
					m_centralFileCheckinScheduled = false;

					WorksharedFileLocked(this, new WorkSharedFileLockedEventArgs(this, false));
				}
				else
				{
					Logger.WriteError("Central File check in failed");
				}
				return eResult;
			}
		}

		internal delegate void SaveToCentralEventHandler(object sender, EventArgs e);
		/// <summary>
		/// This event is raised when local copy is being saved to central
		/// </summary>
		internal event SaveToCentralEventHandler SaveToCentral;

		private void logWatcher_SaveToCentral(object obj)
		{
			using (new DS.Logger())
			{
				// This event was wrote in the windows log module for save to central event
				// It should make local copy continue local edition after save to central
				// while remaining
				if (null != this.SaveToCentral)
				{
					this.SaveToCentral(this, null); //Local copy is reaction on this event
				}
				if (m_centralFileCheckinScheduled)
				{
					DoCentralFileCheckin(true);
				}
			}
		}

		public delegate void ReloadLatestEventHandler(object sender, EventArgs e);
		/// <summary>
		/// This event is raised when latest version of central file is reloaded
		/// </summary>
		public event ReloadLatestEventHandler ReloadLatest;

		private void logWatcher_ReloadLatest(object obj)
		{
			using (new DS.Logger())
			{
				Logger.WriteTrace("Reload latest for central file");
				if (null != ReloadLatest)
				{
					ReloadLatest(this, null); //Local copy is reaction on this event
				}
			}
		}

		/// <summary>
		/// Spec: 3.6.1
		/// </summary>
		private void StopPolling()
		{
			if (m_Polling != null)
			{
				m_Polling.Stop();
				Logger.WriteTrace("Polling stopped for " + WorkDirFilePath);
			}
			else
			{
				Logger.WriteTrace("Polling already stopped for " + WorkDirFilePath);
			}
		}

		/// <summary>
		/// Spec: 3.6.1
		/// </summary>
		void Polling_documentChanged(object sender, PWPollingSet.DocumentChangedEventArgs e)
		{
			Logger.WriteTrace("Document " + e.OdmaID + " has been changed on server");

			if ((e.OdmaID == DocumentODMAID) && (null != WorksharedFileChanged))
			{
				WorksharedFileChanged(this, new WorkSharedFileChangedEventArgs(this));
            }
			else
			{
				// maybe the permission file has been changed
				foreach (DsDocument permdoc in PermissionDocs)
				{
					if ((e.OdmaID == permdoc.DocumentODMAID) && (null != WorksharedFileChanged))
					{
						WorksharedFileChanged(this, new WorkSharedFileChangedEventArgs(permdoc));
						break;
					}
				}
			}
		}

		/// <summary>
		/// Spec: 3.2.3.
		/// </summary>
		public bool UpdateLocalCopy()
		{
			if (!IsRemote)
			{
				return false;
			}
			bool prevPermissionWrting = WritingPermissionDocuments;
			WritingPermissionDocuments = true;
			String tempPath = "";
			bool bResult = m_pProvider.UpdateLocalCopy(DocumentODMAID, ref tempPath, true);
			WritingPermissionDocuments = prevPermissionWrting;
			Logger.WriteTrace("Updated local copy of " + WorkDirFilePath + " with result " + bResult);
			return bResult;
		}

		/// <summary>
		/// Spec: 3.6.4
		/// </summary>
		public void UpdateAllPermissionsDocumentsOnDms(bool bLeaveCheckedOut, bool bPullCopiesFromAppDir)
		{
			if (DocType.CentralFile != DocType)
			{
				throw new System.Exception("Attempt to start updating server copy of permission files for non-Central File");
			}

			Logger.WriteTrace("Started updating server copy of permission files for Central File " + WorkDirFilePath);
			try
			{
				StopPolling();

				foreach (DsDocument permdoc in PermissionDocs)
				{
					if (!permdoc.IsReadOnly || (ErrStatus.OK == permdoc.LockDocument()))
					{
						if (bPullCopiesFromAppDir)
						{
							permdoc.UpdateCopyInWorkingDirectory();
						}

						if (bLeaveCheckedOut)
						{
							if (!permdoc.UpdateServerCopy(false, ARecType.None))
							{
								Logger.WriteError("Cannot update server copy of " + permdoc.AppFilePath);
							}
						}
						else
						{
							ErrStatus nResult = permdoc.CheckIn(true, true, false, false);
							if (ErrStatus.OK != nResult)
							{
								Logger.WriteError("Cannot check in " + permdoc.AppFilePath);
							}
						}
					}
					else
					{
						Logger.WriteError("Cannot check out " + permdoc.AppFilePath);
					}
				}
			}
			catch (Exception e)
			{
				Logger.WriteError("UpdateAllPermissionsDocumentsOnDms failed: " + e.ToString());
			}
			finally
			{
				// Should be called empty
				StartPolling(false);
			}
			Logger.WriteTrace("Ended updating server copy of permission files for Central File " + WorkDirFilePath);
		}

		/// <summary>
		/// Spec: 3.6.3
		/// </summary>
		public bool UpdateAllPermissionsDocumentsLocally(bool bUpdateLocalCopy)
		{
			if (DocType.CentralFile != DocType)
			{
				throw new System.Exception("Attempt to start updating permission files from server for non-Central File");
			}
			Logger.WriteTrace("Started updating permission files from server for Central File " + WorkDirFilePath);

			bool bResult = true;

			bool bPrevWritingPermissionDocuments = WritingPermissionDocuments;
			try
			{
				StopPolling();

				WritingPermissionDocuments = true;

				foreach (DsDocument permdoc in PermissionDocs)
				{
					if (permdoc.IsReadOnly)
					{
						if (bUpdateLocalCopy)
						{
							if (!permdoc.UpdateLocalCopy())
							{
								Logger.WriteError("Cannot update local copy of " + permdoc.WorkDirFilePath);
								bResult = false;
								break;
							}
						}

						if (!permdoc.UpdateCopyInApplicationDirectory())
						{
							Logger.WriteError("Cannot copy " + permdoc.WorkDirFilePath + " from working directory to application directory");
							bResult = false;
							break;
						}
					}
				}
			}
			catch (Exception e)
			{
				Logger.WriteError("Updating permission files from server for Central File failed: " + e.ToString());
				bResult = false;
			}
			finally
			{
				// Should be called empty
				StartPolling(false);
				WritingPermissionDocuments = bPrevWritingPermissionDocuments;
			}
			Logger.WriteTrace("Ended updating permission files from server for Central File " + WorkDirFilePath);
			return bResult;
		}

		/// <summary>
		/// Spec: 3.6.6, 3.6.7
		/// </summary>
		public ErrStatus CheckoutPermissionDocuments()
		{
			Logger.WriteTrace("Starting check out of permission files for Central File " + AppFilePath);

			StopPolling();

			// First of all we should find and remove copies

			System.Collections.Generic.List<string> arPermFiles = new System.Collections.Generic.List<string>();

			bool bPrevWritingPermissionDocuments = WritingPermissionDocuments;
			WritingPermissionDocuments = true;
			foreach (DsDocument permdoc in PermissionDocs)
			{
				arPermFiles.Add(permdoc.DocumentODMAID);
				bool bIsLocallyModified = false;
				if (permdoc.IsReadOnly && m_pProvider.IsDocumentModifiedLocally(permdoc.DocumentODMAID, out bIsLocallyModified))
				{
					if (bIsLocallyModified)
					{
						Logger.WriteTrace("Locally modified permission file is purged: " + permdoc.WorkDirFilePath);
						permdoc.PurgeLocalCopy();
					}
				}
			}

			ErrStatus eResult = ErrStatus.Fail;

			// In this version the attempt to check out a file with PermissionDocs.Count equal to 0 would
			// succeed with no errors.
			// It looks like we should for this case create permission docs and try to check them out
			// before any lock in project wise

			eResult = (ErrStatus)m_pProvider.LockSatellites(DocumentODMAID);
			if (ErrStatus.OK != eResult)
			{
				WritingPermissionDocuments = bPrevWritingPermissionDocuments;
				Logger.WriteError("Permission files check out failed for Central File " + AppFilePath);
				return eResult;
			}

			foreach (DsDocument permdoc in PermissionDocs)
			{
				// Push data to the application folder directly
				permdoc.UpdateCopyInApplicationDirectory();
				// All permission files are to become writable and to be aquired
				permdoc.IsReadOnly = false;
			}
			Logger.WriteTrace("Ended check out of permission files for Central File " + AppFilePath);

			if (PermissionDocs.Count > 0)
				WorksharedFileLocked(this, new WorkSharedFileLockedEventArgs((DsDocument)(PermissionDocs[0]), true));

			WritingPermissionDocuments = bPrevWritingPermissionDocuments;
			return eResult;
		}

		/// <summary>
		/// Spec: 3.6.8
		/// </summary>
		public ErrStatus CheckinPermissionDocuments()
		{
			return CheckinPermissionDocuments(false, true);
		}

		public ErrStatus CheckinPermissionDocuments(bool bIgnoreErrors, bool bUpdateToWorkDir)
		{
			Logger.WriteTrace("Starting check in of permission files for Central File " + AppFilePath);

			// First check if file are already checked in
			bool bAlreadyCheckedIn = true;
			foreach (DsDocument doc in PermissionDocs)
			{
				if (!doc.IsReadOnly)
				{
					bAlreadyCheckedIn = false;
					break;
				}
			}
			if (bAlreadyCheckedIn)
			{
				Logger.WriteTrace("Permission files for Central File " + AppFilePath + " are already checked in");
				m_bPermissionFilesWerentCheckedIn = false;
				return ErrStatus.OK;
			}

			if (bUpdateToWorkDir)
			{
				// Push permission files from application folder to PW workdir
				foreach (DsDocument permdoc in PermissionDocs)
				{
					permdoc.UpdateCopyInWorkingDirectory();
				}
			}

			ErrStatus eResult = (ErrStatus)m_pProvider.UnlockSatellites(DocumentODMAID, true);
			if (ErrStatus.OK != eResult && !bIgnoreErrors)
			{
				Logger.WriteError("Permission files check in failed for Central File " + AppFilePath);
			}
			else
			{
				foreach (DsDocument permdoc in PermissionDocs)
				{
					permdoc.IsReadOnly = true;
				}
				StartPolling(false);

				WorksharedFileLocked(this, new WorkSharedFileLockedEventArgs((DsDocument)(PermissionDocs[0]), false));

				Logger.WriteTrace("Ended check in of permission files for Central File " + AppFilePath);
			}

			m_bPermissionFilesWerentCheckedIn = false;
			return eResult;
		}

		/// <summary>
		/// Spec: 3.6.9
		/// </summary>
		public ErrStatus FreePermissionDocuments()
		{
			Logger.WriteTrace("Starting freeing of permission files for Central File " + AppFilePath);

			// Second pernult parameter is false here
			ErrStatus eResult = (ErrStatus)m_pProvider.UnlockSatellites(DocumentODMAID, false);
			if (ErrStatus.OK != eResult)
			{
				Logger.WriteError("Permission files freeing failed for Central File " + AppFilePath);
			}
			else
			{
				foreach (DsDocument permdoc in PermissionDocs)
				{
					permdoc.IsReadOnly = true;
				}
				StartPolling(false);

				if (PermissionDocs.Count > 0)
					WorksharedFileLocked(this, new WorkSharedFileLockedEventArgs((DsDocument)(PermissionDocs[0]), false));

				Logger.WriteTrace("Ended freeing of permission files for Central File " + AppFilePath);
			}

			return eResult;
		}

		/// <summary>
		/// Spec: 3.1.2
		/// </summary>
		public String GetOwnerName(bool bCheckSatellites)
		{
			using (new DS.Logger())
			{
				String satellitesOwner = "";
				String centralfileOwner = m_pProvider.GetDocumentOwner(DocumentODMAID);
				if (bCheckSatellites)
				{
					satellitesOwner = GetPermissionDocumentsOwnerName();
				}
				if (!String.IsNullOrEmpty(satellitesOwner) && (satellitesOwner.ToLower() != DocStorage.Instance.UserName.ToLower()))
				{
					centralfileOwner = satellitesOwner;
				}
				return centralfileOwner;
			}
		}

		/// <summary>
		/// Spec: 3.1.2
		/// Should be performed for central file only
		/// </summary>
		public String GetPermissionDocumentsOwnerName()
		{
			using (new DS.Logger())
			{
				// If friendly name has to be found?
				if (PermissionDocs.Count == 0)
				{
					return "";
				}
				// If more than 1 user use permission files then?
				String userName = DocStorage.Instance.UserName.ToLower();
				String res = "";
				String item = "";
				foreach (DsDocument permdoc in PermissionDocs)
				{
					item = permdoc.GetOwnerName(false);
					if (!String.IsNullOrEmpty(item))
					{
						res = item;
						if (res.ToLower() != userName)
						{
							break;
						}
					}
				}
				return res;
			}
		}

		private bool IsLockedByApplication()
		{
			if (System.IO.File.Exists(AppFilePath))
			{
				try
				{
					System.IO.FileStream fs =
						System.IO.File.Open(AppFilePath, System.IO.FileMode.Open,
						System.IO.FileAccess.Write, System.IO.FileShare.None);

					//  the file is unlocked, eventually it is CLOSED
					if (fs != null)
					{
						fs.Close();
						return false;
					}
				}
				catch
				{
				}
			}
			return true;
		}

		internal bool ArePermissionDocumentsLocked()
		{
			if (DocType.CentralFile != DocType)
			{
				Logger.WriteError("Invalid document type passed to ArePermissionDocumentsLocked");
			}

			CheckingPermissionDocuments = true;

			foreach (DsDocument permdoc in PermissionDocs)
			{
				// Form pure local or from hard disk opened file we should open with error if writable
				// This test could not properly on application start when temporary files are being opened
				if (permdoc.IsLockedByApplication())
				{
					CheckingPermissionDocuments = false;
					return true;
				}
			}
			CheckingPermissionDocuments = false;

			return false;
		}

		public RefInfo GetRefInfoFromLocalRefSetToAdd(ulong RefElmId)
		{
			if (null == m_LocalReferenceCache || null == m_LocalReferenceCache.ReferencesToAdd)
			{
				// It's local document - no PW detected for this document
				// which is a result of AddIn unload for example
				return null;
			}
			return (m_LocalReferenceCache.ReferencesToAdd[RefElmId] as RefInfo);
		}

		private string GetReferenceAttachedLocallyFileName()
		{
			return AppFilePath + ".refinfo.xml";
		}

		/// <summary>
		/// Spec: 3.7.1
		/// </summary>
		private void LoadReferencesAttachedLocally()
		{
			if (IsRemote) { return; }
			if (!System.IO.File.Exists(GetReferenceAttachedLocallyFileName()))
			{
				m_LocalReferenceCache = new RefInfoCache();
				Logger.WriteTrace("Cannot load references attached locally - so creating empty reference cache");
				return; // no such file
			}

			using (System.IO.FileStream fs = System.IO.File.Open(GetReferenceAttachedLocallyFileName(), System.IO.FileMode.Open))
			{
				try
				{
					System.Runtime.Serialization.Formatters.Soap.SoapFormatter bf =
						new System.Runtime.Serialization.Formatters.Soap.SoapFormatter();

					// in upgraded document it may be switch problem
					bf.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;

					m_LocalReferenceCache = bf.Deserialize(fs) as RefInfoCache;
					Logger.WriteTrace("Local reference chache loaded");

				}
				catch (Exception e)
				{
					Logger.WriteError("Error while local reference cache initialization: " + e.Message);
				}
			}

			if (null == m_LocalReferenceCache)
			{
				m_LocalReferenceCache = new RefInfoCache();
				Logger.WriteTrace("Cannot load references attached locally - so creating empty reference cache");
			}
		}

		/// <summary>
		/// Spec: 3.7.2
		/// </summary>
		private void SaveReferencesAttachedLocally()
		{
			if (IsRemote) { return; }
			System.IO.FileStream fs = null;
			try
			{
				string sFileName = GetReferenceAttachedLocallyFileName();
				Logger.WriteTrace("Saving references to : " + sFileName + " for Document: " + WorkDirFilePath + "(" + AppFilePath + "\\" + AppID.ToString() + ")");
				fs = System.IO.File.Create(sFileName);
				System.Runtime.Serialization.Formatters.Soap.SoapFormatter bf =
					new System.Runtime.Serialization.Formatters.Soap.SoapFormatter();
				// According to MSDN in Framework 2 default serialization algorithm is changed and to avoid
				// serious problems we should use Simple style for compatibility with previous versions
				// where Full is default.
				bf.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
				bf.Serialize(fs, m_LocalReferenceCache);
				fs.Close();
			}
			catch (Exception e)
			{
				if (null != fs)
				{
					fs.Close();
				}
				Logger.WriteError("Error while SaveReferencesAttachedLocally: " + e.Message);
			}
		}

		/// <summary>
		/// Spec: 3.7.3
		/// </summary>
		public bool AttachSelectedReference(DsDocument reference, ulong refelmId, bool bOverlay)
		{
			using (new DS.Logger())
			{
				bool bResult = false;
				// stop polling for references
				StopReferencePolling();

				if (IsRemote)
				{
					// use provider
					if (m_pProvider.ReferenceAttachSelected(DocumentODMAID,
																											reference.WorkDirFilePath,
																											refelmId,
						bOverlay ? ReferenceType.Overlay : ReferenceType.Attachment))
					{
						Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached to " + WorkDirFilePath);
						bResult = true;
					}
				}
				else
				{
					// use local storage
					RefInfo refinfonew = new RefInfo(refelmId);
					refinfonew.ReferencePath = reference.WorkDirFilePath;
					refinfonew.ReferenceODMAID = reference.DocumentODMAID;
					refinfonew.Type = (bOverlay ? ReferenceType.Overlay : ReferenceType.Attachment);

					Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached locally to "
						+ WorkDirFilePath + "(" + AppFilePath + "\\" + AppID.ToString() + ")");

					m_LocalReferenceCache.AddReference(refinfonew);
					bResult = true;
				}
				StartReferencePolling();
				return bResult;

			}
		}

		/// <summary>
		/// Spec: 3.7.3
		/// </summary>
		public bool AttachReference(DsDocument reference, ulong refelmId, bool bOverlay)
		{
			using (new DS.Logger())
			{
				bool bResult = false;
				// stop polling for references
				StopReferencePolling();

				if (IsRemote)
				{
					// use provider
					if (m_pProvider.ReferenceAttach(WorkDirFilePath,
																					reference.DocumentODMAID,
																					refelmId,
						bOverlay ? ReferenceType.Overlay : ReferenceType.Attachment))
					{
						Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached to " + WorkDirFilePath);
						bResult = true;
					}
				}
				else
				{
					// use local storage
					RefInfo refinfonew = new RefInfo(refelmId);
					refinfonew.ReferencePath = reference.WorkDirFilePath;
					refinfonew.ReferenceODMAID = reference.DocumentODMAID;
					refinfonew.Type = (bOverlay ? ReferenceType.Overlay : ReferenceType.Attachment);

					Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached locally to "
						+ WorkDirFilePath + "(" + AppFilePath + "\\" + AppID.ToString() + ")");

					m_LocalReferenceCache.AddReference(refinfonew);
					bResult = true;
				}
				StartReferencePolling();
				return bResult;
			}
		}

		bool IsReferenceInInitialReferenceSet(ulong RefElmId)
		{
			if (null == m_InitialReferenceSet)
			{
				return false;
			}
			foreach (RefInfo item in m_InitialReferenceSet)
			{
				if (item.RefElmId == RefElmId) { return true; }
			}
			return false;
		}

		/// <summary>
		/// Reads reference data from PW
		/// </summary>
		public List<RefInfo> GetReferences()
		{
			using (new DS.Logger())
			{
				System.Collections.Generic.List<RefInfo> lRefInfos = new System.Collections.Generic.List<RefInfo>();

				foreach (PWProvider.ReferenceInformation item in m_pProvider.GetDocumentReferences(DocumentODMAID).Values)
				{
					RefInfo refinfonew = new RefInfo(item.ElementID);
					refinfonew.ReferenceODMAID = item.DocumentODMAID;
					refinfonew.ReferencePath = m_pProvider.ODMAIDToLocalPath(refinfonew.ReferenceODMAID);
					lRefInfos.Add(refinfonew);
				}
				return lRefInfos;
			}
		}

		/// <summary>
		/// Spec: 3.7.5
		/// </summary>
		public bool InitializeReferences(List<RefInfo> ReferencesSavedInDocument)
		{
			return InitializeReferences(ReferencesSavedInDocument, false);
		}

		/// <summary>
		/// Spec: 3.7.5
		/// </summary>
		public bool InitializeReferences(List<RefInfo> ReferencesSavedInDocument, bool reload)
		{
			const bool VALUE_CHANGED = true;

			using (new DS.Logger())
			{
				Logger.WriteTrace("Initializing references for: " + AppFilePath);
				bool bRefListModified = false;

				m_InitialReferenceSet = ReferencesSavedInDocument;

				if (!IsRemote)
				{
					LoadReferencesAttachedLocally();
					Logger.WriteTrace("Document is not remote");

					return bRefListModified;
				}

				// copy attachment information from server to local cache
				bool isInSaved = false;

				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo = m_pProvider.GetDocumentReferences(DocumentODMAID);

				Logger.WriteTrace("Processing references saved in PW");

				foreach (PWProvider.ReferenceInformation refserveritem in refsInfo.Values)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Type: {3}",
															refserveritem.ElementID.ToString(),
															refserveritem.documentGuid.ToString(),
															String.IsNullOrEmpty(refserveritem.DocumentODMAID) ? "" : refserveritem.DocumentODMAID,
															refserveritem.Type.ToString()));

					if ((ReferencesSavedInDocument.Count == 0) &&
						(refserveritem.ElementID != UInt64.MinValue))
					{
						isInSaved = false;
					}
					else
					{
						isInSaved = false;
						foreach (RefInfo refitem in ReferencesSavedInDocument)
						{
							if ((refitem.RefElmId != UInt64.MinValue) &&
								(refserveritem.ElementID != UInt64.MinValue) &&
								(refserveritem.ElementID == refitem.RefElmId))
							{
								isInSaved = true;
								break;
							}
						}
					}

					if (!isInSaved)
					{
						RefInfo item = new RefInfo(refserveritem.ElementID);
						item.referenceGuid = refserveritem.documentGuid;
						item.ReferenceODMAID = refserveritem.DocumentODMAID;
						ReferencesSavedInDocument.Add(item);
						Logger.WriteTrace("Reference will be added");
					}
					else
					{
						Logger.WriteTrace("Reference is found, ignored");
					}
				}

				// open references on server
				Logger.WriteTrace("Processing references in document");
				foreach (RefInfo item in ReferencesSavedInDocument)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															item.RefElmId.ToString(),
															item.referenceGuid.ToString(),
															String.IsNullOrEmpty(item.ReferenceODMAID) ? "" : item.ReferenceODMAID,
															String.IsNullOrEmpty(item.ReferencePath) ? "" : item.ReferencePath,
															item.Type.ToString()));

					if (item.RefElmId == UInt64.MinValue)
					{
						Logger.WriteError("Incorrect RefElmId");
						throw new System.Exception("Incorrect RefElmId");
					}
					String tempRefLocal = "";
					if (m_pProvider.ReferenceOpen(WorkDirFilePath, ref tempRefLocal, item.RefElmId, false, reload, false))
					{
						Logger.WriteTrace("Reference: " + tempRefLocal + " is initialized for document: " + WorkDirFilePath);
						if (item.ReferencePath.ToLower() != tempRefLocal.ToLower())
						{
							bRefListModified |= VALUE_CHANGED;
							item.ReferencePath = tempRefLocal;
							Logger.WriteTrace("Changing reference path to " + tempRefLocal);
						}
					}
					else
					{
						Logger.WriteWarning("Reference: " + tempRefLocal + " cannot be initialized for document: " + WorkDirFilePath);
					}
				}
				Logger.WriteTrace("References initialized with result: " + bRefListModified);
				return bRefListModified;
			}
		}

		/// <summary>
		/// Spec: 3.7.6
		/// </summary>
		public void SynchronizeReferences(List<RefInfo> ReferencesSavedInDocument)
		{
			if (IsRemote)
			{
				Logger.WriteTrace("Processing remote document references");
				SynchronizeReferences(ReferencesSavedInDocument, this, true);
			}
			else
			{
				Logger.WriteError("invocation allowed for remote documents only");
			}
		}

		/// <summary>
		/// Spec: 3.7.8
		/// </summary>
		public void SynchronizeReferences(List<RefInfo> ReferencesSavedInDocument, DsDocument targetDoc, bool bDeleteReferencesMissingInThisDocument)
		{
			using (new DS.Logger())
			{
				// Retrieve actual references for a document
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo = m_pProvider.GetDocumentReferences(targetDoc.DocumentODMAID);

				if ((null == refsInfo) || ((ReferencesSavedInDocument.Count == 0) && (refsInfo.Count == 0)))
				{
					Logger.WriteTrace("There are no references to process");
					return;
				}

				// stop polling
				StopReferencePolling();

				// 1-st stage
				// Determine which references have to be added

				System.Collections.Generic.List<RefInfo> refsInfo_ToBeAdded = new System.Collections.Generic.List<RefInfo>();

				Logger.WriteTrace("Processing references in document");
				// Check current references in document
				foreach (RefInfo refindocitem in ReferencesSavedInDocument)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															refindocitem.RefElmId.ToString(),
															refindocitem.referenceGuid.ToString(),
															String.IsNullOrEmpty(refindocitem.ReferenceODMAID) ? "" : refindocitem.ReferenceODMAID,
															String.IsNullOrEmpty(refindocitem.ReferencePath) ? "" : refindocitem.ReferencePath,
															refindocitem.Type.ToString()));

					if (!refsInfo.ContainsKey(refindocitem.RefElmId))
					{
						Logger.WriteTrace("Reference will be added");
						refsInfo_ToBeAdded.Add(refindocitem);
						continue;
					}

					if (refsInfo[refindocitem.RefElmId].DocumentODMAID != refindocitem.ReferenceODMAID)
					{
						// the reference has been changed
						refsInfo_ToBeAdded.Add(refindocitem);
						Logger.WriteTrace("Reference will be added");
					}
					else
					{
						Logger.WriteTrace("Reference is found, ignored");
					}

					// Sync with type, especially if it's changed remote for satellite file
					m_pProvider.SetLinkType(targetDoc.WorkDirFilePath, refindocitem.RefElmId, refindocitem.Type);
				}
				// 2-nd stage
				// Determine which references have to be removed

				System.Collections.Generic.List<RefInfo> refsInfo_ToBeRemoved = new System.Collections.Generic.List<RefInfo>();

				Logger.WriteTrace("Processing references saved in PW");
				// Check the references saved on ProjectWise
				foreach (PWProvider.ReferenceInformation refserveritem in refsInfo.Values)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Type: {3}",
															refserveritem.ElementID.ToString(),
															refserveritem.documentGuid.ToString(),
															String.IsNullOrEmpty(refserveritem.DocumentODMAID) ? "" : refserveritem.DocumentODMAID,
															refserveritem.Type.ToString()));

					bool refsInSaved = false;
					foreach (RefInfo refitem in ReferencesSavedInDocument)
					{
						if (refitem.RefElmId == refserveritem.ElementID)
						{
							// check for OffDisc special class of PW files
							if (ErrStatus.OpenFromDisk == DocStorage.Instance.IsPWFile(refitem.ReferencePath))
								break;

							if (System.IO.Path.GetFileName(m_pProvider.ODMAIDToLocalPath(refserveritem.DocumentODMAID)).ToLower() ==
								System.IO.Path.GetFileName(refitem.ReferencePath).ToLower())
							{
								refsInSaved = true;
								break;
							}
						}

					}
					if (!refsInSaved)
					{
						// PW has been found will be removed
						RefInfo refinfoinpw = new RefInfo(refserveritem.ElementID);
						refinfoinpw.referenceGuid = refserveritem.documentGuid;
						refinfoinpw.ReferenceODMAID = refserveritem.DocumentODMAID;
						if (!IsRemote)
						{
							if (bDeleteReferencesMissingInThisDocument || // all references to be deleted with setup
								m_LocalReferenceCache.ReferencesToDelete.Contains(refinfoinpw.RefElmId) || // references are removed locally
								IsReferenceInInitialReferenceSet(refinfoinpw.RefElmId)) // maybe this reference was lost in local copy somehow
							{
								// the reference has been found will be removed
								Logger.WriteTrace("Reference will be removed");
								refsInfo_ToBeRemoved.Add(refinfoinpw);
							}
							else
							{
								// we could not process new references from another sessions with last local file open
								Logger.WriteTrace("Found local reference, ignored");
								continue;
							}

						}
						else
						{
							Logger.WriteTrace("Reference will be removeed because it does not exist");
							refsInfo_ToBeRemoved.Add(refinfoinpw);
						}
						continue;
					}
					Logger.WriteTrace("Reference found, ignored");
				}

				// 3-rd stage - (the operations have to be performed only after all read operations are done for each individual file)

				// add links
				Logger.WriteTrace("Processing references to add");
				foreach (RefInfo refitem in refsInfo_ToBeAdded)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															refitem.RefElmId.ToString(),
															refitem.referenceGuid.ToString(),
															String.IsNullOrEmpty(refitem.ReferenceODMAID) ? "" : refitem.ReferenceODMAID,
															String.IsNullOrEmpty(refitem.ReferencePath) ? "" : refitem.ReferencePath,
															refitem.Type.ToString()));

					// Update information in case if local reference cache is used
					if (!IsRemote)
					{
						if (m_LocalReferenceCache.ReferencesToAdd.ContainsKey(refitem.RefElmId) &&
							!m_LocalReferenceCache.ReferencesToDelete.ContainsKey(refitem.RefElmId))
						{
							// the reference has been found will be added
							if (String.IsNullOrEmpty(refitem.ReferenceODMAID)) //We had saved information about locally added reference
							{
								refitem.ReferenceODMAID = (m_LocalReferenceCache.ReferencesToAdd[refitem.RefElmId] as RefInfo).ReferenceODMAID;
								Logger.WriteTrace("Reference ODMAID changed to " + refitem.ReferenceODMAID);
							}
							refitem.Type = (m_LocalReferenceCache.ReferencesToAdd[refitem.RefElmId] as RefInfo).Type;
							Logger.WriteTrace("Reference type changed to " + refitem.Type.ToString());
						}
					}

					// The reference here may be already serialized to ProjectWise server so we operate 
					// safely with ODMA types
					if (!String.IsNullOrEmpty(refitem.ReferenceODMAID))
					{
						if (m_pProvider.ReferenceAttach(targetDoc.WorkDirFilePath, refitem.ReferenceODMAID, refitem.RefElmId, refitem.Type))
						{
							Logger.WriteTrace("Reference: " + refitem.ReferenceODMAID + " is attached to document: " + targetDoc.WorkDirFilePath
								+ " type is: " + refitem.Type.ToString());

							bool IsReferenceInInitialReferenceSet = false;
							foreach (RefInfo RefInList in m_InitialReferenceSet)
							{
								if (RefInList.RefElmId == refitem.RefElmId)
								{
									IsReferenceInInitialReferenceSet = true;
									break;
								}
							}
							if (!IsReferenceInInitialReferenceSet)
							{
								m_InitialReferenceSet.Add(refitem);
							}
						}
						else
						{
							Logger.WriteError("Cannot attach reference: " + refitem.ReferenceODMAID + " to document: " + targetDoc.WorkDirFilePath
								+ " type is: " + refitem.Type.ToString());
						}
					}
					else
					{
						Logger.WriteTrace("Reference ODMAID is undefined, ignored");
					}
				}

				// remove links
				Logger.WriteTrace("Processing references to remove");
				foreach (RefInfo refitem in refsInfo_ToBeRemoved)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															refitem.RefElmId.ToString(),
															refitem.referenceGuid.ToString(),
															String.IsNullOrEmpty(refitem.ReferenceODMAID) ? "" : refitem.ReferenceODMAID,
															String.IsNullOrEmpty(refitem.ReferencePath) ? "" : refitem.ReferencePath,
															refitem.Type.ToString()));

					// Check if the reference was already added by PW
					bool refWasAdded = false;
					foreach (RefInfo refInfoToBeAdded in refsInfo_ToBeAdded)
					{
						if (refInfoToBeAdded.RefElmId == refitem.RefElmId && !string.IsNullOrEmpty(refInfoToBeAdded.ReferenceODMAID))
						{
							refWasAdded = true;
							Logger.WriteTrace("Reference " + refitem.ReferenceODMAID + " has been added and won't be removed");
							break;
						}
					}
					if (!refWasAdded)
					{
						// Remove reference
						if (targetDoc.DetachReference(refitem.RefElmId))
						{
							Logger.WriteTrace("Reference: " + refitem.ReferenceODMAID + " is removed from document: " + targetDoc.WorkDirFilePath
								+ " type is: " + refitem.Type.ToString());
							//Remove if reference is processed when save local copy as and save central file as
							for (int i = 0; i < m_InitialReferenceSet.Count; i++)
							{
								if (m_InitialReferenceSet[i].RefElmId == refitem.RefElmId)
								{
									m_InitialReferenceSet.RemoveAt(i);
								}
							}
						}
						else
						{
							Logger.WriteTrace("Cannot remove reference: " + refitem.ReferenceODMAID + " from document: " + targetDoc.WorkDirFilePath
								+ " type is: " + refitem.Type.ToString());
						}
					}
				}

				// clean references cache here to avoid collision for the following sessions of the same document
				// in case of incorrect destruction of DsDoc instance
				m_LocalReferenceCache = new RefInfoCache();

				StartReferencePolling();
			}
		}

		/// <summary>
		/// Spec: 3.7.4
		/// </summary>
		public void SynchronizeReferencesAfterSaveAs(List<RefInfo> ReferencesSavedInDocument, DsDocument targetDoc)
		{
			using (new DS.Logger())
			{
				// local copy is target doc - we should save references to central file first and then add, because we need to remove all
				// before save
				// create for central from local
				DsDocument TargetDocToWrite = this;
				if (DocType.LocalCopy == DocType)         // local copy was saved
				{
					// So write references as central file
					TargetDocToWrite = CentralFile;
				}

				// Retrieve actual references for a document
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo = m_pProvider.GetDocumentReferences(TargetDocToWrite.DocumentODMAID);

				if ((null == refsInfo) || ((ReferencesSavedInDocument.Count == 0) && (refsInfo.Count == 0)))
				{
					Logger.WriteTrace("There are no references to process");
					return;
				}

				// In this function only references are added and checkout removed
				// for case new ids are generated after save as
				// source document is also removed with no references to process
				// so no action needed

				System.Collections.Generic.List<RefInfo> refsInfo_ToBeAdded = new System.Collections.Generic.List<RefInfo>();

				Logger.WriteTrace("Processing references in document");
				// Check current references in document
				foreach (RefInfo refindocitem in ReferencesSavedInDocument)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															refindocitem.RefElmId.ToString(),
															refindocitem.referenceGuid.ToString(),
															String.IsNullOrEmpty(refindocitem.ReferenceODMAID) ? "" : refindocitem.ReferenceODMAID,
															String.IsNullOrEmpty(refindocitem.ReferencePath) ? "" : refindocitem.ReferencePath,
															refindocitem.Type.ToString()));

					// In this case ODMA ID is ignored because this function can also be called from the other contexts
					if (refsInfo.ContainsKey(refindocitem.RefElmId))
					{
						//Use PW-provided ODMA ID because it is always a central file document and it is correct
						refindocitem.ReferenceODMAID = refsInfo[refindocitem.RefElmId].DocumentODMAID;
						refsInfo_ToBeAdded.Add(refindocitem);
						Logger.WriteTrace("Reference will be added");
					}
					else
					{
						// code inserted for bug PW_00075
						// As this function is invoked only in one context it's safe to add locally found at this point into PW
						// because what we see here is the real picture of local cache
						if (m_LocalReferenceCache.ReferencesToAdd.ContainsKey(refindocitem.RefElmId) &&
							!m_LocalReferenceCache.ReferencesToDelete.ContainsKey(refindocitem.RefElmId))
						{
							refindocitem.ReferenceODMAID = (m_LocalReferenceCache.ReferencesToAdd[refindocitem.RefElmId] as RefInfo).ReferenceODMAID;
							refsInfo_ToBeAdded.Add(refindocitem);
							Logger.WriteTrace("Reference will be added");
						}
					}
				}

				// add links
				Logger.WriteTrace("Processing references to add");
				foreach (RefInfo refitem in refsInfo_ToBeAdded)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															refitem.RefElmId.ToString(),
															refitem.referenceGuid.ToString(),
															String.IsNullOrEmpty(refitem.ReferenceODMAID) ? "" : refitem.ReferenceODMAID,
															String.IsNullOrEmpty(refitem.ReferencePath) ? "" : refitem.ReferencePath,
															refitem.Type.ToString()));

					if (!String.IsNullOrEmpty(refitem.ReferenceODMAID))
					{
						if (m_pProvider.ReferenceAttach(targetDoc.WorkDirFilePath, refitem.ReferenceODMAID, refitem.RefElmId, refitem.Type))
						{
							Logger.WriteTrace("Reference: " + refitem.ReferenceODMAID + "is attached to document: " + targetDoc.WorkDirFilePath
								+ " type is: " + refitem.Type.ToString());
						}
						else
						{
							Logger.WriteError("Cannot attach reference: " + refitem.ReferenceODMAID + " to document: " + targetDoc.WorkDirFilePath
								+ " type is: " + refitem.Type.ToString());
						}
					}

				}
			}
		}

		/// <summary>
		/// Spec: 3.7.7
		/// </summary>
		public void ValidateReferences(List<RefInfo> ReferencesSavedInDocument, ref List<RefInfo> unresolvedOnDMS)
		{
			using (new DS.Logger())
			{
				if (!IsRemote)
				{
					Logger.WriteWarning("Validate references cannot be invoked for local document");
					return;
				}

				// Retrieve actual reference for a document
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo_Actual = m_pProvider.GetDocumentReferences(DocumentODMAID);

				if ((refsInfo_Actual == null) || ((ReferencesSavedInDocument.Count == 0) && (refsInfo_Actual.Count == 0)))
				{
					Logger.WriteTrace("There are no references to process");
					return;
				}

				System.Collections.Generic.List<RefInfo> refsInfo_SavedInDocument = new System.Collections.Generic.List<RefInfo>();

				foreach (RefInfo refindocitem in ReferencesSavedInDocument)
				{
					if (!refsInfo_Actual.ContainsKey(refindocitem.RefElmId))
					{
						refsInfo_SavedInDocument.Add(refindocitem);
					}
				}

				// Second: process remaining references
				Logger.WriteTrace("Checking unresolved references");
				foreach (RefInfo refitem in refsInfo_SavedInDocument)
				{
					Logger.WriteTrace(String.Format("Reference to process : RefElmId {0}, GUID: {1}, ODMAID: {2}, Path: {3}, Type: {4}",
															refitem.RefElmId.ToString(),
															refitem.referenceGuid.ToString(),
															String.IsNullOrEmpty(refitem.ReferenceODMAID) ? "" : refitem.ReferenceODMAID,
															String.IsNullOrEmpty(refitem.ReferencePath) ? "" : refitem.ReferencePath,
															refitem.Type.ToString()));

					if (m_pProvider.LocalPathToODMAID(refitem.ReferencePath) == "")
					{
						Logger.WriteTrace("Reference: " + refitem.ReferencePath + " cannot be resolved on PW");
						unresolvedOnDMS.Add(refitem);
					}
					else
					{
						Logger.WriteTrace("Reference: " + refitem.ReferencePath + " resolved on PW");
					}
				}

			}
		}

		/// <summary>
		/// Spec: 3.7.9
		/// </summary>
		public bool DetachReference(UInt64 RefElmId)
		{
			using (new DS.Logger())
			{
				bool bResult = false;

				// stop polling
				StopReferencePolling();

				// remote doc
				if (IsRemote)
				{
					if (m_pProvider.DetachReference(DocumentODMAID, "", RefElmId))
					{
						Logger.WriteTrace("Reference: " + RefElmId + "is detached from document: " + DocumentODMAID);
						bResult = true;
					}
				}
				else // to local cache
				{
					m_LocalReferenceCache.DeleteReference(new RefInfo(RefElmId));
					Logger.WriteTrace("Reference: " + RefElmId + "is detached locally from document: " + WorkDirFilePath);
					bResult = true;
				}

				// restore polling
				StartReferencePolling();

				return bResult;
			}
		}

		/// <summary>
		/// Spec: 3.7.10
		/// </summary>
		public bool StartReferencePolling()
		{
			if (!IsRemote)
			{
				Logger.WriteError("Reference polling cannot be started for local document " + AppFilePath);
				return false;
			}

			if (Configuration.ReferencePollingInterval > 0)
			{
				if (m_bRefPollingStopped)
				{
					if (m_pProvider.StartReferencePolling(WorkDirFilePath, (int)Configuration.ReferencePollingInterval))
					{
						Logger.WriteTrace("Reference polling is started for " + WorkDirFilePath);
						m_bRefPollingStopped = false;
					}
					else
					{
						Logger.WriteWarning("Cannot start reference polling for " + WorkDirFilePath);
						return false;
					}
				}
				else
				{
					Logger.WriteWarning("Reference polling is already started for " + WorkDirFilePath);
				}
			}
			else
			{
				Logger.WriteTrace("Reference polling is not started for " + WorkDirFilePath + " because polling is turned off");
			}
			return true;
		}

		/// <summary>
		/// Spec: 3.7.11
		/// </summary>
		internal bool StopReferencePolling()
		{
			if (!IsRemote)
			{
				Logger.WriteError("Reference polling cannot be stopped for local document " + AppFilePath);
				return false;
			}

			if (!m_bRefPollingStopped)
			{
				if (m_pProvider.StopReferencePolling(WorkDirFilePath))
				{
					Logger.WriteTrace("Reference polling is stopped for " + WorkDirFilePath);
					m_bRefPollingStopped = true;
				}
				else
				{
					Logger.WriteWarning("Cannot stop reference polling for " + WorkDirFilePath);
					return false;
				}
			}
			else
			{
				Logger.WriteTrace("Reference polling is already stopped for " + WorkDirFilePath);
			}
			return true;
		}

		/// <summary>
		/// Spec: 3.7.12
		/// </summary>
		public List<String> AskReloadReferences(bool bSilent)
		{
			using (new DS.Logger())
			{
				System.Collections.Generic.List<String> lRelatedMoikers = new System.Collections.Generic.List<String>();
				String[] moikers = null;
				if (m_pProvider.DoReloadReferences(WorkDirFilePath, ref moikers, bSilent))
				{
					if (null != moikers)
					{
						lRelatedMoikers.AddRange(moikers);
					}
				}
				return lRelatedMoikers;
			}
		}

		/// <summary>
		/// Spec: 3.6.5
		/// </summary>
		public ErrStatus CheckOutReference(List<RefInfo> ReferencesSavedInDocument, String sReferenceFilePath)
		{
			using (new DS.Logger())
			{
				// This invocaton takes idea that there are checked out references in current central file already
				// and right after central file will be checked in they will be free.
				// Before that they should be aquired with checkout. Now idea is outdated because new resolving
				// system
				if (AppFilePath.ToLower() == sReferenceFilePath.ToLower())
				{
					return ErrStatus.OK;
				}

				bool foundInReferenceSet = false;

				string referenceODMAID = m_pProvider.LocalPathToODMAID(sReferenceFilePath);
				if (String.IsNullOrEmpty(referenceODMAID))
				{
					return ErrStatus.OK;
				}

				// Now switch to central file

				DsDocument TargetDocToAssign = this;
				if (DocType.LocalCopy == DocType)         // local copy was saved
				{
					// So write references as central file
					TargetDocToAssign = CentralFile;
				}

				// Retrieve actual references for a document
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo_Actual = m_pProvider.GetDocumentReferences(TargetDocToAssign.DocumentODMAID);

				if ((refsInfo_Actual == null) || ((ReferencesSavedInDocument.Count == 0) && (refsInfo_Actual.Count == 0)))
				{
					return ErrStatus.OK;
				}

				// First: process checked out
				// References that are saved in PW
				foreach (PWProvider.ReferenceInformation refserveritem in refsInfo_Actual.Values)
				{
					if (refserveritem.DocumentODMAID == referenceODMAID)
					{
						foundInReferenceSet = true;
						break;
					}
				}

				// References locally added remotely
				if (!foundInReferenceSet)
				{
					foreach (RefInfo refitem in ReferencesSavedInDocument)
					{
						if (refitem.ReferencePath.ToLower() == sReferenceFilePath.ToLower())
						{
							foundInReferenceSet = true;
							break;
						}
					}
				}

				if (foundInReferenceSet)
				{
					//Add the reference without setting it's path. 
					ErrStatus eErrCheckOut = (ErrStatus)m_pProvider.LockDocument(referenceODMAID);
					if (ErrStatus.OK != eErrCheckOut)
					{
						return eErrCheckOut;
					}
				}
				return ErrStatus.OK;
			}
		}

		public ErrStatus CheckInReference(List<RefInfo> ReferencesSavedInDocument, String sReferenceFilePath)
		{
			using (new DS.Logger())
			{
				//This invocaton takes idea that there are checked out references in new document already.
				//right after file is checked in idea is outdated because new resolving system

				if (AppFilePath.ToLower() == sReferenceFilePath.ToLower())
				{
					return ErrStatus.OK;
				}

				bool foundInReferenceSet = false;

				string referenceODMAID = m_pProvider.LocalPathToODMAID(sReferenceFilePath);
				if (String.IsNullOrEmpty(referenceODMAID))
				{
					return ErrStatus.OK;
				}

				// Now switch to central file

				DsDocument TargetDocToAssign = this;
				if (DocType.LocalCopy == DocType)         // local copy was saved
				{
					// So write references as central file
					TargetDocToAssign = CentralFile;
				}

				// Retrieve actual references for a document
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo_Actual = m_pProvider.GetDocumentReferences(TargetDocToAssign.DocumentODMAID);

				if ((refsInfo_Actual == null) || ((ReferencesSavedInDocument.Count == 0) && (refsInfo_Actual.Count == 0)))
				{
					return ErrStatus.OK;
				}

				// First: process checked out
				// References that are saved in PW
				foreach (PWProvider.ReferenceInformation refserveritem in refsInfo_Actual.Values)
				{
					if (refserveritem.DocumentODMAID == referenceODMAID)
					{
						foundInReferenceSet = true;
						break;
					}
				}

				// References locally added remotely
				if (!foundInReferenceSet)
				{
					foreach (RefInfo refitem in ReferencesSavedInDocument)
					{
						if (refitem.ReferencePath.ToLower() == sReferenceFilePath.ToLower())
						{
							foundInReferenceSet = true;
							break;
						}
					}
				}

				if (foundInReferenceSet)
				{
					//Doc checkin
					ErrStatus eErrCheckIn = (ErrStatus)m_pProvider.UnlockDocument(referenceODMAID, true);
					if (ErrStatus.OK != eErrCheckIn)
					{
						return eErrCheckIn;
					}
				}
				return ErrStatus.OK;

			}
		}

		/// <summary>
		/// Spec: 3.2.4
		/// </summary>
		public void ShowProperties()
		{
			using (new DS.Logger())
			{
				if (!IsRemote)
				{
					Logger.WriteError("show properties  cannot be invoked for local document");
					return;
				}
				m_pProvider.ShowProperties(WorkDirFilePath);
			}
		}

		/// <summary>
		/// Updates intervals
		/// </summary>
		public void UpdatePollingIntervals()
		{
			if (this.DocType == DocType.CentralFile)
			{
				StopPolling();
				m_Polling.TimeToWait = Configuration.CentralFilePollingInterval;
				StartPolling(true);
			}

			if ((this.DocType == DocType.CentralFile) || (this.DocType == DocType.Project) || (this.DocType == DocType.ProjTemplate))
			{
				StopReferencePolling();
				StartReferencePolling();
			}
		}

		public bool PermissionsCheckinThreadStarted
		{
			get
			{
				lock (m_oSynchLock)
				{
					return m_bPermissionsCheckinThreadStarted;
				}
			}
			set
			{
				lock (m_oSynchLock)
				{
					m_bPermissionsCheckinThreadStarted = value;
				}
			}
		}


		public void UpdateReferences(List<RefInfo> ReferencesSavedInDocument)
		{
			using (new DS.Logger())
			{
				Logger.WriteTrace("Updating reference information for: " + AppFilePath);
				if (DocType.CentralFile != DocType)
				{
					return;
				}

				// copy attachment information from server to local cache
				bool isInSaved = false;
				System.Collections.Generic.List<RefInfo> lstRemainServerRefsSet = new System.Collections.Generic.List<RefInfo>();
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo = m_pProvider.GetDocumentReferences(DocumentODMAID);
				foreach (PWProvider.ReferenceInformation refserveritem in refsInfo.Values)
				{
					if ((ReferencesSavedInDocument.Count == 0) &&
						(refserveritem.ElementID != UInt64.MinValue))
					{
						isInSaved = false;
					}
					else
					{
						isInSaved = false;
						foreach (RefInfo refitem in ReferencesSavedInDocument)
						{
							if ((refitem.RefElmId != UInt64.MinValue) &&
								(refserveritem.ElementID != UInt64.MinValue) &&
								(refserveritem.ElementID == refitem.RefElmId))
							{
								isInSaved = true;
								break;
							}
						}
					}
					if (!isInSaved)
					{
						RefInfo item = new RefInfo(refserveritem.ElementID);
						item.referenceGuid = refserveritem.documentGuid;
						item.ReferenceODMAID = refserveritem.DocumentODMAID;
						lstRemainServerRefsSet.Add(item);
					}
				}
				foreach (RefInfo item in lstRemainServerRefsSet)
				{
					if (item.RefElmId == UInt64.MinValue)
					{
						throw new System.Exception("Incorrect RefElmId");
					}
					String tempRefLocal = "";
					if (m_pProvider.ReferenceOpen(WorkDirFilePath, ref tempRefLocal, item.RefElmId, false, false, false))
					{
						Logger.WriteTrace("Reference: " + tempRefLocal + " is initialized for document: " + WorkDirFilePath);
					}
				}
			}
		}

		/// <summary>
		/// Spec: 3.7.13
		/// Returns null if failed
		/// </summary>
		/// <param name="RefElmId"></param>
		/// <returns></returns>
		public RefInfo GetSavedRefInfo(ulong RefElmId)
		{
			RefInfo refinfo = null;

			System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo = m_pProvider.GetDocumentReferences(DocumentODMAID);
			if (null != refsInfo)
			{
				if (refsInfo.ContainsKey(RefElmId))
				{
					refinfo = new RefInfo(RefElmId);
					refinfo.RefElmId = RefElmId;
					refinfo.ReferenceODMAID = refsInfo[RefElmId].DocumentODMAID;
					refinfo.ReferencePath = m_pProvider.ODMAIDToLocalPath(refinfo.ReferenceODMAID);
				}
			}

			return refinfo;

		}

		/// <summary>
		/// Spec: 3.5.3
		/// </summary>
		public bool CheckPermissionFilesCreationPossibility(String sMasterPath)
		{
			bool bPrevWritingPermissionDocuments = WritingPermissionDocuments;
			WritingPermissionDocuments = true;
			String sFolder = System.IO.Path.GetDirectoryName(sMasterPath) + "\\";
			String sFilePrefix = System.IO.Path.GetFileNameWithoutExtension(sMasterPath) + "_";
			// Try to save test document
			String workDirItem = sFolder + sFilePrefix + PermissionFiles.Files[0];
			String sOdmaId = m_pProvider.CreateDocument(workDirItem, 0);

			// Not succesfull
			if (String.IsNullOrEmpty(sOdmaId))
			{
				WritingPermissionDocuments = bPrevWritingPermissionDocuments;
				return false;
			}

			// Delete test doc
			m_pProvider.DeleteDocument(DocStorage.Instance.GetWorkDirPath(workDirItem, DocType.Project));
			WritingPermissionDocuments = bPrevWritingPermissionDocuments;
			return true;
		}

		/// <summary>
		/// Spec: 3.2.6
		/// </summary>
		public ErrStatus AddRevitTypeDocument(String sOriginalFamilyPath, DsDocument oFamilyTypeDoc)
		{
			using (new DS.Logger())
			{
				DsDocument dsSatDoc = null;

				if (DocType.Family != DocType) { return ErrStatus.OK; }
				if (String.IsNullOrEmpty(sOriginalFamilyPath)) { return ErrStatus.OK; }

				// Check txt file in src

				string sTempSrcFamilyTypesFilePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sOriginalFamilyPath), System.IO.Path.GetFileNameWithoutExtension(sOriginalFamilyPath) + ".txt");
				if (!System.IO.File.Exists(sTempSrcFamilyTypesFilePath)) { return ErrStatus.OK; }

				// Document is created here
				String sFamilyTypesPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(WorkDirFilePath), System.IO.Path.GetFileNameWithoutExtension(WorkDirFilePath) + ".txt");

				if (null != oFamilyTypeDoc)
				{
					dsSatDoc = oFamilyTypeDoc;
				}
				else
				{
					dsSatDoc = DocStorage.Instance.CreateDocument(sFamilyTypesPath, DocType.RevitType);
					if (null == dsSatDoc)
					{
						Logger.WriteError("Failed to create revit type document on ProjectWise");
						return ErrStatus.Fail;
					}

					try
					{
						System.IO.File.Copy(sTempSrcFamilyTypesFilePath, sFamilyTypesPath, true);
					}
					catch (Exception)
					{
                        Logger.WriteError("Failed to update revit type file to working directory");
                        DocStorage.Instance.DeleteDocumentFromServer(dsSatDoc);
                        return ErrStatus.Fail;
					}
				}

				// add permission doc as satellite
				if (m_pProvider.AddSatelliteDocument(DocumentODMAID, dsSatDoc.DocumentODMAID) == false)
				{
					Logger.WriteError("Failed to add revit type document as satellite document");
                    DocStorage.Instance.DeleteDocumentFromServer(dsSatDoc);
                    return ErrStatus.Fail;
				}

				ErrStatus eResult = (ErrStatus)m_pProvider.UnlockDocument(dsSatDoc.DocumentODMAID, true);
				if (ErrStatus.OK != eResult)
				{
					Logger.WriteError("Failed to unlock revit type file on ProjectWise");
                    DocStorage.Instance.DeleteDocumentFromServer(dsSatDoc);
                }
				else
				{
					dsSatDoc.IsReadOnly = true;
					dsSatDoc.Close();
				}
				return eResult;
			}
		}

		public bool CanBeOpenInRevit
		{
			get
			{
				if ((DocType.Project == DocType) ||
					(DocType.Family == DocType) ||
					(DocType.ProjTemplate == DocType) ||
					(DocType.BuildingComp == DocType))
				{
					return true;
				}
				return false;
			}
		}

		public long ServerLinksCount
		{
			get
			{
				long ret = 0;

				if ((DocType.CentralFile == DocType) ||
					(DocType.Project == DocType) ||
					(DocType.ProjTemplate == DocType) ||
					(DocType.LocalCopy == DocType))
				{
					String sDocumentODMAID = DocumentODMAID;
					if (DocType.LocalCopy == DocType)
					{
						sDocumentODMAID = CentralFile.DocumentODMAID;
					}
					IDictionary<UInt64, PWProvider.ReferenceInformation> savedRefs = m_pProvider.GetDocumentReferences(sDocumentODMAID);

					if (null != savedRefs)
					{
						ret = savedRefs.Count;
					}
				}
				return ret;
			}
		}

		/// <summary>
		///  Spec: 3.6.13
		/// </summary>
		public ErrStatus FreeAndClose()
		{
			using (new DS.Logger())
			{
				ErrStatus eResult = ErrStatus.OK;

				// stop polling
				StopPolling();
				StopReferencePolling();

				// clean cache in case this object would not be disposed
				m_LocalReferenceCache = null;
				m_Polling = null;
				m_bRefPollingStopped = true;

				if (IsRemote)
				{
					// inactivity interval has passed: check in both files
					// Unlock
					if (!IsReadOnly)
					{
						eResult = (ErrStatus)m_pProvider.UnlockDocument(this.m_sDocumentODMAId, false);
						IsReadOnly = true;
					}

					if (ErrStatus.OK == eResult)
					{
						if (m_pProvider.CloseDocument(this.WorkDirFilePath))
						{
							eResult = ErrStatus.OK;
						}
						else
						{
							eResult = ErrStatus.Fail;
						}
					}
				}

				Dispose();
				return eResult;
			}
		}

		#endregion

		#region Public properties

		public long LastPermissionFileAccessTime
		{
			get
			{
				lock (this)
				{
					return m_lLastPermissionFileAccessTime;
				}
			}
			set
			{
				lock (this)
				{
					m_lLastPermissionFileAccessTime = value;
				}
			}
		}

		public long LastPermissionFileCheckoutErrorTime
		{
			get { return m_lLastPermissionFileCheckoutErrorTime; }
			set { m_lLastPermissionFileCheckoutErrorTime = value; }
		}

		#endregion

		#region Private methods

		private void CheckinPermissions()
		{
			using (new DS.Logger())
			{
				m_bPermissionFilesWerentCheckedIn = false;

				int nCounter = 0;

				// Waint 1 second 10 times not to use 1 sec sampling in the future
				int nWaitStep = (int)(TimeSpan.FromSeconds(1).TotalMilliseconds / 10);

				do
				{
					System.Threading.Thread.Sleep(nWaitStep);
					if (nCounter == 0)
					{
						Logger.WriteTrace("Permission file check in thread is waiting for inactivity for " + AppFilePath);
						if (ArePermissionDocumentsLocked())
						{
							LastPermissionFileAccessTime = DateTime.Now.Ticks;
						}
					}

					++nCounter;

					if (10 == nCounter)
					{
						nCounter = 0;
					}

					if (WritingPermissionDocuments)
					{
						// Assume that permission file is locked
						LastPermissionFileAccessTime = DateTime.Now.Ticks;
					}

					if (m_bTerminatePermissionFileCheckInThread)
					{
						PermissionsCheckinThreadStarted = false;
						m_bTerminatePermissionFileCheckInThread = false;
						m_bPermissionFilesWerentCheckedIn = true;
						m_PermissionCheckinWaitHandle.Set();
						return;
					}

				} while ((DateTime.Now.Ticks - LastPermissionFileAccessTime) < (long)(Configuration.BorrowingInactivityInterval * 10000000L));

				// First check if file are already checked in
				bool bAlreadyCheckedIn = false;
				foreach (DsDocument doc in PermissionDocs)
				{
					if (doc.IsReadOnly)
					{
						bAlreadyCheckedIn = true;
						break;
					}
				}
				if (bAlreadyCheckedIn == false)
				{
					Logger.WriteTrace("Permission files check in started from special thread for " + AppFilePath + " (ID=" + DocID + ")");

					// 2-nd parameter: true, 3-rd - true - because we should update working directory on check in,
					// 1-st is true - because of we try to check in file all by one
					ErrStatus eStatus = CheckinPermissionDocuments(true, true);
					if (ErrStatus.OK != eStatus)
					{
						Logger.WriteError("Error: can't check in permission files from special thread for " + AppFilePath + " (ID=" + DocID + ")");
					}
				}
				else
				{
					Logger.WriteWarning("Permission files check in can't be started from special thread for " + AppFilePath + " (ID=" + DocID + ") because they are already checked in");
				}
				PermissionsCheckinThreadStarted = false;
				m_bTerminatePermissionFileCheckInThread = false;
				m_PermissionCheckinWaitHandle.Set();
				return;
			}
		}

		public void StartPermissionFileCheckInThread()
		{

			if (DocType.CentralFile != DocType) { return; }

			lock (m_oSynchLock)
			{
				if (m_bPermissionsCheckinThreadStarted)
				{
					return;
				}
				m_bPermissionsCheckinThreadStarted = true;
			}

			m_bTerminatePermissionFileCheckInThread = false;
			m_PermissionCheckinWaitHandle.Reset();

			m_oPermissionFileCheckInThread =
				new System.Threading.Thread(new System.Threading.ThreadStart(this.CheckinPermissions));
			m_oPermissionFileCheckInThread.Start();
			Logger.WriteTrace("Starting permission files check in thread for " + AppFilePath);
		}

		public void StopPermissionFileCheckInThread()
		{
			if (DocType.CentralFile != DocType) { return; }
			if (!PermissionsCheckinThreadStarted) { return; }

			Logger.WriteTrace("Stopping permission files check in thread for " + AppFilePath);
			m_bTerminatePermissionFileCheckInThread = true;

			m_PermissionCheckinWaitHandle.WaitOne();
			Logger.WriteTrace("Permission files check in thread stopped for " + AppFilePath);
		}

		public bool IsPermissionFilesWerentCheckedIn
		{
			get
			{
				return m_bPermissionFilesWerentCheckedIn;
			}
			set
			{
				m_bPermissionFilesWerentCheckedIn = value;
			}
		}

		public bool CheckPermissionFilesIntegrity()
		{
			return CheckPermissionFilesIntegrity(true);
		}

		public bool CheckPermissionFilesIntegrity(bool skipEmptySetValidation)
		{
			if (DocType.CentralFile != DocType) { return true; }

			bool prevWritingPermissionDocuments = WritingPermissionDocuments;
			if (((PermissionDocs.Count == 0) & skipEmptySetValidation))
			{
				// no data can be checked - no permission docs for central file yet associated
				return true;
			}
			if (PermissionDocs.Count == PermissionFiles.Files.Length)
			{
				return true;
			}

			WritingPermissionDocuments = true;

			bool fileWasFound = false;

			foreach (String item in PermissionFiles.Files)
			{
				fileWasFound = false;

				foreach (DsDocument doc in PermissionDocs)
				{
					if (System.IO.Path.GetFileName(doc.WorkDirFilePath).ToLower() ==
						System.IO.Path.GetFileNameWithoutExtension(WorkDirFilePath).ToLower() + "_" + item)
					{
						fileWasFound = true;
						break;
					}
				}

				if (!fileWasFound)
				{
					// No permission file
					// Use pw provider for direct permission file read from server
					String sFolder = "", sFilePrefix = "";
					try
					{
						sFolder = System.IO.Path.GetDirectoryName(WorkDirFilePath) + "\\";
						sFilePrefix = System.IO.Path.GetFileNameWithoutExtension(WorkDirFilePath) + "_";
					}
					catch (Exception)
					{
						Logger.WriteError("Failed to obtain permission files location");
						WritingPermissionDocuments = prevWritingPermissionDocuments;
						return false;
					}

					DsDocument dsSatDoc = DocStorage.Instance.CreateDocument(System.IO.Path.Combine(sFolder, sFilePrefix + item), DocType.Permission);
					if (null == dsSatDoc)
					{
						Logger.WriteError("Failed to create permission file on ProjectWise");
						WritingPermissionDocuments = prevWritingPermissionDocuments;
						return false;
					}
					// add permission doc as satellite
					if (m_pProvider.AddSatelliteDocument(DocumentODMAID, dsSatDoc.DocumentODMAID) == false)
					{
						Logger.WriteError("Failed to add permission file as satellite document");
						WritingPermissionDocuments = prevWritingPermissionDocuments;
						return false;
					}
					if (!dsSatDoc.UpdateServerCopy(false, ARecType.None))
					{
						Logger.WriteError("Failed to update server copy of permission file");
						WritingPermissionDocuments = prevWritingPermissionDocuments;
						return false;
					}
					if (IsReadOnly)
					{
						// On Ready Only it is required to release locking checkout
						dsSatDoc.CheckIn(true, true, true, false);
					}
					PermissionDocs.Add(dsSatDoc);
				}
			}
			WritingPermissionDocuments = prevWritingPermissionDocuments;
			return true;
		}

		/// <summary>
		///  Spec: 3.7.14
		/// </summary>
		public List<RefInfo> ServerDocumentRefInfo
		{
			get
			{
				System.Collections.Generic.List<RefInfo> lRefInfos = new System.Collections.Generic.List<RefInfo>(0);
				System.Collections.Generic.IDictionary<UInt64, PWProvider.ReferenceInformation> refsInfo = m_pProvider.GetDocumentReferences(DocumentODMAID);
				foreach (PWProvider.ReferenceInformation refserveritem in refsInfo.Values)
				{
					RefInfo refinfonew = new RefInfo(refserveritem.ElementID);
					refinfonew.ReferenceODMAID = refserveritem.DocumentODMAID;
					refinfonew.referenceGuid = refserveritem.documentGuid;
					refinfonew.ReferencePath = m_pProvider.ODMAIDToLocalPath(refserveritem.DocumentODMAID);
					lRefInfos.Add(refinfonew);
				}
				return lRefInfos;
			}
		}

		/// <summary>
		///  Spec: 3.6.15
		/// </summary>
		public void FreeAndReloadFromServer()
		{
			using (new DS.Logger())
			{
				DsDocument TargetDocToAssign = this;
				if (DocType.LocalCopy == DocType)         // local copy was saved
				{
					if (null != CentralFile)
					{
						// So write references as central file
						TargetDocToAssign = CentralFile;
					}
				}

				bool bOldPermissionDocumentState = TargetDocToAssign.WritingPermissionDocuments;
				TargetDocToAssign.WritingPermissionDocuments = true;

				if (!TargetDocToAssign.IsReadOnly)
				{
					m_pProvider.UnlockDocument(TargetDocToAssign.m_sDocumentODMAId, false);
					TargetDocToAssign.IsReadOnly = true;
				}

				if (IntPtr.Zero == TargetDocToAssign.AppID) // if document is closed
				{
					TargetDocToAssign.PurgeLocalCopy();

					if (DocType.CentralFile == TargetDocToAssign.DocType)
					{
						foreach (DsDocument permdoc in TargetDocToAssign.PermissionDocs)
						{
							permdoc.IsReadOnly = true;
							permdoc.PurgeLocalCopy();
						}
					}

					TargetDocToAssign.UpdateLocalCopy();

					if (DocType.CentralFile == TargetDocToAssign.DocType)
					{
						TargetDocToAssign.UpdateAllPermissionsDocumentsLocally(false);
					}
				}
				TargetDocToAssign.WritingPermissionDocuments = bOldPermissionDocumentState;
			}
		}

		#endregion

		#region Private fields and properties

		[System.NonSerialized]
		private PWProvider m_pProvider = null;

		private long m_lDocID = 0;
		/// <summary>
		/// Cached application document;
		/// </summary>
		private IntPtr m_pAppID = IntPtr.Zero;

		/// <summary>
		/// Model Document path
		/// </summary>
		private string m_sAppFilePath = "";

		/// <summary>
		/// Model Work Directory path
		/// </summary>
		private string m_sWorkDirFilePath = "";

		/// <summary>
		/// Project Wise specific string
		/// </summary>
		private string m_sDocumentODMAId = "";
        /// <summary>
        /// Actual ODMA id of the document stored on the DMS server
        /// </summary>
        private string m_sServerMoniker = "";

        private bool m_bIsReadOnly = true;
        private bool m_bIsWritable = false;
		private DocType m_eDocType = DocType.Project;
		private bool m_bIsRemote = true;
		private bool m_bIsNew = false;
		private bool m_bIsResolveLinksDialogShownOnOpen = false;
		private bool m_bIsWritableChecked = false;
		private bool m_bDisposingStarted = false;

		/// <summary>
		/// Whether it is file disposed already
		/// </summary>
		private bool m_bDisposed = false;

		/// <summary>
		/// Performs the checkin when it become possible
		/// </summary>
		[System.NonSerialized]
		private DelayedCheckinPerformer m_oDelayedCheckinPerformer = null;

		[System.NonSerialized]
		private PWPollingSet m_Polling = new PWPollingSet();
		private bool m_bRefPollingStopped = true;

		private bool m_bWritingPermissionDocuments = false;

		private bool m_bPermissionsCheckinThreadStarted = false;

		private object m_oSynchLock = new object();

		[System.NonSerialized]
		private System.Threading.Thread m_oPermissionFileCheckInThread = null;

		private System.Collections.ArrayList m_PermissionDocs = new System.Collections.ArrayList();

		/// <summary>
		/// References attached while the document is not remote
		/// </summary>
		private RefInfoCache m_LocalReferenceCache = new RefInfoCache();

		private long m_lLastPermissionFileAccessTime = 0;

		private long m_lLastPermissionFileCheckoutErrorTime = 0;

		private volatile bool m_bTerminatePermissionFileCheckInThread = false;

		/// <summary>
		/// After local copy failes to perform periodic Central File activity check in it may occur that
		/// it can't check in permission files on time and local copy is not readonly yet.
		/// On first subsequent call to localcopy CheckIn, DoCentralFileCheckin or FreeAndClose this
		/// flag have to be tested and once it's true the permission files checkin to be performed
		/// </summary>
		private bool m_bPermissionFilesWerentCheckedIn = false;

		private bool m_bDelayCheckIn = false;

		/// <summary>
		/// Local copy files stores link to central file
		/// </summary>
		private DsDocument m_CentralFile = null;

		#endregion

		/// <summary>
		/// List tracks translation between LocalCopy and Central File
		/// It should be empty for CentralFile itself
		/// We need it because there were cases when temporary items would
		/// loose relations with related ELement Ids (revision numbering e.t.c.)
		/// </summary>
        private List<RefInfo> m_InitialReferenceSet = null;

		private bool m_centralFileCheckinScheduled = false;

        // wait handle for permission files checkin
        [System.NonSerialized]
        private System.Threading.EventWaitHandle m_PermissionCheckinWaitHandle = new System.Threading.AutoResetEvent(false);
    }
}
