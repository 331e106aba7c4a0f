/*
 * Resolves project folders and items to local file paths and publishes files into them, choosing
 * each step by the mapped repository type: a ProjectWise (PW) datasource, a Connect project share,
 * or a plain local folder. The folder-level lookups (GetFolder, GetShareFolder, folder
 * GetLocalPath) feed both the item-level GetLocalPath and the publish methods. Publishing first
 * asks GetOverWriteOptions, which calls CheckFileExists and may show a dialog. It then either runs
 * ImportFileCreateVersion against the DMS or calls CreateFile on the share folder. String helpers
 * parse monikers, version suffixes and DMS-style paths. DMS work goes through the shared
 * PwdiProjectPresentationDms.Dms.Provider, and share work through the ConnectClient singleton.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using Bentley.Connect.Client.API;
using DmsApi;
using DmsApi.Interfaces;
using DmsApi.Storage;
using DmsInterfaces;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectShare;
using Folder = PwdiProjectPresentation.ProjectShare.Folder;
using File = PwdiProjectPresentation.ProjectShare.File;

namespace PwdiProjectPresentation
{
	public static class DmsExtenstions
	{
		/// <summary>
		/// Windows networking call that maps a drive name such as "X:" to its remote UNC name in
		/// the buffer; it returns 0 on success and an error code otherwise, and length is passed in
		/// as the buffer capacity in characters.
		/// </summary>
		[DllImport("mpr.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern int WNetGetConnection([MarshalAs(UnmanagedType.LPTStr)] String localName,
			[MarshalAs(UnmanagedType.LPTStr)] StringBuilder remoteName, ref int length);

		/// <summary>
		/// Takes the text after the last backslash, up to the first '?'. For example,
		/// "C:\dir\a.dwg?3" gives i=7 and a '?' at index 12, so l=5 and the result is "a.dwg".
		/// Without a backslash, i is 0.
		/// </summary>
		public static string GetFileName(this string moniker)
		{
			int i = moniker.LastIndexOf("\\", StringComparison.Ordinal) + 1;
			int l = moniker.IndexOf("?", StringComparison.Ordinal) < 0 ? moniker.Length - i : moniker.IndexOf("?", StringComparison.Ordinal) - i;
			return moniker.Substring(i, l);
		}

		/// <summary>
		/// Returns an empty string when the id already is the latest version, so callers can leave
		/// the name undecorated. A non-latest id with an empty version string is labelled
		/// "Initial".
		/// </summary>
		public static string GetVersionName(this string odmaid)
		{
			string latest = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetLatestVersion(odmaid);
			string version = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetVersion(odmaid);

			if (latest == version)
			{
				return "";
			}

			return string.IsNullOrEmpty(version) ? "Initial" : version;
		}

		/// <summary>
		/// Cuts from the last '?' to the end, so "x?1" becomes "x"; a moniker without '?' comes
		/// back unchanged.
		/// </summary>
		public static string GetMonikerWithoutVersion(this string moniker)
		{
			int index = moniker.LastIndexOf("?", StringComparison.Ordinal);
			if (-1 == index)
			{
				return moniker;
			}
			return moniker.Substring(0, index);
		}

		/// <summary>
		/// Keeps everything from the first '/' and prefixes the localized share and home names,
		/// then turns every slash into a backslash. For example, "p/a/b" becomes
		/// "&lt;Share&gt;\&lt;Home&gt;\a\b", and a path without '/' ends in a lone backslash.
		/// </summary>
		public static string GetProjectSharePath(this string path)
		{
			int ix = path.IndexOf("/");
			string a = LocalizedStrings.ProjectWiseShare + "/" + LocalizedStrings.Home +
			           (ix == -1 ? "/" : path.Substring(ix));
			return a.Replace("/", "\\");
		}

		/// <summary>
		/// Yields " (name)" with a leading space, ready to append to a display name, or an empty
		/// string for the latest version.
		/// </summary>
		public static string GetVersionSuffix(this string odmaid)
		{
			string vname = odmaid.GetVersionName();
			if (!string.IsNullOrEmpty(vname))
			{
				return $" ({vname})";
			}
			return String.Empty;
		}

		/// <summary>
		/// Only PW-mapped folders give a DMS folder, built from RepositoryId as its id; any other
		/// mapping, or none, returns null.
		/// </summary>
		public static DmsApi.Folder GetFolder(this ProjectFolder pi)
		{
			if (pi.MappedRepositoryFolder == null || pi.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
			{
				return null;
			}

			return new DmsApi.Folder(pi.MappedRepositoryFolder.RepositoryId, PwdiProjectPresentationDms.Dms.Provider);
		}

		/// <summary>
		/// Looks up a share-mapped folder by Connect project id and repository id; the result can
		/// still be null if the lookup finds nothing.
		/// </summary>
		public static Folder GetShareFolder(this ProjectFolder pi)
		{
			if (pi.MappedRepositoryFolder == null || pi.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Share)
			{
				return null;
			}

			return ConnectClient.ConnectClient.Instance.GetParticularProjectFolder(pi.Project.ConnectProjectId, pi.MappedRepositoryFolder.RepositoryId);
		}

		/// <summary>
		/// For PW folders the RepositoryId itself serves as the folder's odmaid.
		/// </summary>
		public static string GetPwFolderOdmaid(this ProjectFolder pi)
		{
			if (pi.MappedRepositoryFolder == null || pi.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
			{
				return null;
			}

			return pi.MappedRepositoryFolder.RepositoryId;
		}

		/// <summary>
		/// Local-mapped folders store their file system path in RepositoryId.
		/// </summary>
		public static string GetLocalFolder(this ProjectFolder f)
		{
			if (f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.RepositoryId != null &&
				f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
			{
				return f.MappedRepositoryFolder.RepositoryId;
			}
			return null;
		}

		/// <summary>
		/// The folder itself is appended so the joined path ends with its own name, which also
		/// keeps Aggregate from seeing an empty list. For example, project "P" with path [A,B] and
		/// folder C gives "&lt;Project&gt; P: A\B\C".
		/// </summary>
		public static string GetPresentationPath(this ProjectFolder pi)
		{
			List<ProjectFolder> list = pi.PresentationPath;
			list.Add(pi);

			return LocalizedStrings.Project + " " + pi.Project.Name + ": " +
				   list.Select(f => f.Name).Aggregate((current, next) => current + "\\" + next);
		}

		/// <summary>
		/// Creates %TEMP%\ProjectShare\&lt;folderId&gt; if needed and returns it with a trailing
		/// backslash; both GetLocalPath overloads use it as the download cache for share files.
		/// </summary>
		private static string GetProjectShareCachePath(string folderId)
		{
			string temp = System.IO.Path.GetTempPath();
			string projectShareCache = System.IO.Path.Combine(temp, "ProjectShare");
			if (!System.IO.Directory.Exists(projectShareCache))
				System.IO.Directory.CreateDirectory(projectShareCache);
			string _projectShareFolder = System.IO.Path.Combine(projectShareCache, folderId);
			if (!System.IO.Directory.Exists(_projectShareFolder))
				System.IO.Directory.CreateDirectory(_projectShareFolder);
			_projectShareFolder += "\\";
			return _projectShareFolder;
		}

		/// <summary>
		/// Returns null when nothing can be resolved. Local folders return their stored path. PW
		/// folders return the DMS working directory. Share folders return the temp cache path.
		/// </summary>
		public static string GetLocalPath(this ProjectFolder f, bool checkExistance = true)
		{
			if (f.MappedRepositoryFolder == null || f.MappedRepositoryFolder.RepositoryId == null) return null;

			if (f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
			{
				return f.MappedRepositoryFolder.RepositoryId;
			}
			else if (f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
			{
				IConnection conn = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByFolder(f.MappedRepositoryFolder.RepositoryId);
				if (conn == null)
				{
					return null;
				}
				// One login attempt is made; if the connection is still not logged in afterwards,
				// the folder is treated as unreachable.
				if (!conn.IsLoggedIn)
				{
					conn.Login();
				}
				if (!conn.IsLoggedIn)
				{
					return null;
				}
				var folder = new DmsApi.Folder(f.MappedRepositoryFolder.RepositoryId, PwdiProjectPresentationDms.Dms.Provider);
				// An empty Name is taken to mean the id did not resolve to a real DMS folder.
				if (string.IsNullOrEmpty(folder.Name))
				{
					return null;
				}
				return folder.WorkdirPath;
			}
			else if (f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Share)
			{
				try
				{
					Folder _pfcurrent =
						ConnectClient.ConnectClient.Instance.GetParticularProjectFolder(f.Project.ConnectProjectId, f.MappedRepositoryFolder.RepositoryId);
					if (_pfcurrent == null)
					{
						return null;
					}
					// The item overload passes false, so it gets a cache path without the remote
					// existence round trip.
					if (checkExistance)
					{
						if (!_pfcurrent.Exist)
						{
							return null;
						}
					}

					return GetProjectShareCachePath(f.MappedRepositoryFolder.RepositoryId);
				}
				catch 
				{
					// Any failure in the share lookup or in creating the cache directory is
					// logged, and the method falls through to null.
					Ump.Provider.WriteError("Cannot resolve project share folder");
				}
			}
			return null;
		}
		/// <summary>
		/// Returns "" rather than null on failure, and the final check clears any path that is not
		/// an existing file. With updateLocalCopy false, PW documents resolve only to their
		/// expected path and share documents are not downloaded.
		/// </summary>
		public static string GetLocalPath(this ProjectItem pi, bool updateLocalCopy = true)
		{
			string localPath = "";
			if (pi.Document == null)
			{
				return localPath;
			}
			if (pi.Document.Repository.RepositoryType == RepositoryType.PW)
			{
				IConnection conn = null;
				try
				{
					// Lookup errors are swallowed so that a null connection takes the
					// out-of-context branch below.
					conn = PwdiProjectPresentationDms.Dms.Provider.GetConnectionByDocument(pi.Document.RepositoryId);
				}
				catch
				{
				}
				// Taken when there is no logged-in connection or the connection belongs to a
				// datasource other than the active one; the document is then opened in Attach mode
				// instead of refreshed.
				if (conn == null || !conn.IsLoggedIn ||
					PwdiProjectPresentationDms.Dms.Provider.ActiveConnection == null ||
					PwdiProjectPresentationDms.Dms.Provider.ActiveConnection.Datasource != conn.Datasource)
				{
					// try to open document outside of the context
					if (!updateLocalCopy)
					{
						return "";
					}
					// A null connection skips the login and still attempts the open.
					if (conn != null && !conn.IsLoggedIn)
					{
						if (!conn.Login())
						{
							return "";
						}
					}
					bool lastRevision = true;
					// If this open fails, control continues to the refresh step below.
					if (PwdiProjectPresentationDms.Dms.Provider.Document.Open(pi.Document.RepositoryId, OpenDocumentMode.Attach, ref localPath, ref lastRevision))
					{
						return localPath;
					}
				}
				if (updateLocalCopy)
				{
					// If the refresh fails, an attach open is tried as a fallback; if that also
					// fails, localPath keeps whatever the out parameter held, and the final
					// existence check decides.
					if (!PwdiProjectPresentationDms.Dms.Provider.Document.UpdateLocalCopy(pi.Document.RepositoryId, 0, out localPath))
					{
						bool lastRevision = true;
						if (PwdiProjectPresentationDms.Dms.Provider.Document.Open(pi.Document.RepositoryId, OpenDocumentMode.Attach, ref localPath, ref lastRevision))
						{
							return localPath;
						}
					}
				}
				else
				{
					// Only derives the working path from the id; nothing is fetched.
					localPath = PwdiProjectPresentationDms.Dms.Provider.PathFromOdmaId(pi.Document.RepositoryId);
				}
			}
			else if (pi.Document.Repository.RepositoryType == RepositoryType.Local)
			{
				localPath = pi.Document.RepositoryPath;
			}
			else if (pi.Document.Repository.RepositoryType == RepositoryType.Share)
			{
				// The share folder is found through the document's parent repository id, not
				// through the item's folder mapping.
				Folder _pfcurrent = ConnectClient.ConnectClient.Instance.GetParticularProjectFolder(pi.ParentFolder.Project.ConnectProjectId,
										pi.Document.ParentRepositoryId);
				if (_pfcurrent == null)
				{
					return "";
				}

				// Passing false skips the remote existence check; an empty result means the parent
				// folder has no share cache path, and the temp cache is built here instead.
				string _projectShareFolder = GetLocalPath(pi.ParentFolder, false);
				
				if (string.IsNullOrEmpty(_projectShareFolder))
				{
					// temp folder will be used
					// check existance if shared folder

					if (!_pfcurrent.Exist)
					{
						return "";
					}

					IEnumerable<File> files = _pfcurrent.Files;

					// The file is matched by id first; if that fails, a warning is logged and the
					// first file whose name equals the document's original name is used.
					File existingFile = files.FirstOrDefault(f => f.IdString == pi.Document.RepositoryId);
					if (existingFile == null)
					{
						Ump.Provider.WriteWarning(
							string.Format("Cannot resolve the file by Id for '{0}'", pi.Name));
							
						existingFile = files.FirstOrDefault(f => f.Name == pi.Document.OriginalName);
						if (existingFile == null)
						{
							return "";
						}
					}

					try
					{
						// The cache folder is keyed by the parent repository id; if the directory
						// cannot be created, the method returns "".
						_projectShareFolder = GetProjectShareCachePath(pi.Document.ParentRepositoryId);
					}
					catch
					{
						return "";
					}

					// DownloadTo returns the path it wrote, and that file is confirmed on disk
					// before it is returned.
					localPath = existingFile.DownloadTo(_projectShareFolder);
					if (System.IO.File.Exists(localPath))
					{
						return localPath;
					}

					return "";
				}

				// The expected cached path is the folder plus the item name; it is returned as is
				// when no refresh is requested, provided the file exists.
				localPath = System.IO.Path.Combine(_projectShareFolder, pi.Name);
				if (updateLocalCopy)
				{
					IEnumerable<File> files = _pfcurrent.Files;

					// Same id-then-name match as above, followed by a fresh download into the
					// cache.
					File existingFile = files.FirstOrDefault(f => f.IdString == pi.Document.RepositoryId);
					if (existingFile == null)
					{
						Ump.Provider.WriteWarning(
							string.Format("Cannot resolve the file by Id for '{0}'", pi.Name));
						existingFile = files.FirstOrDefault(f => f.Name == pi.Document.OriginalName);
						if (existingFile == null)
						{
							return "";
						}
					}
					localPath = existingFile.DownloadTo(_projectShareFolder);
				}
			}

			if (!System.IO.File.Exists(localPath))
			{
				localPath = "";
			}

			return localPath;
		}

		/// <summary>
		/// The document is created in the DMS first, and temp comes back through the ref argument
		/// as the new document's working file path. The source is then copied onto that path.
		/// Returns "" when creation fails. A copy failure is only logged, so the odmaid is still
		/// returned.
		/// </summary>
		public static string ImportFile(this DmsApi.Folder f, string sourceFileName, bool unlock = true)
		{
			string temp = Path.GetFileName(sourceFileName);
			string odmaid = PwdiProjectPresentationDms.Dms.Provider.Document.Create(f, temp, ref temp, temp);

			if (string.IsNullOrEmpty(odmaid))
			{
				return "";
			}
			try
			{
				// just quick operation if it points to the same file, but with different case
				if (Path.GetFullPath(temp).ToLower() != Path.GetFullPath(sourceFileName).ToLower())
				{
					System.IO.File.Copy(sourceFileName, temp, true);
				}
			}
			catch
			{
				Ump.Provider.WriteError(
					string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Failed_to_overwrite_the_existing_document_while_import_for__0,
						temp));
			}
			if (unlock)
			{
				PwdiProjectPresentationDms.Dms.Provider.Document.UnLock(odmaid);
			}
			return odmaid;
		}

		/// <summary>
		/// Resets a document to the first state of the folder's workflow. Nothing happens when the
		/// folder has no workflow or no states, when the document has no state, or when it is
		/// already in the first state.
		/// </summary>
		private static void SetInitialWorkflowState(this DmsApi.Folder f, string documentOdmaid)
		{
			var workflows = PwdiProjectPresentationDms.Dms.Provider.ActiveConnection.Workflows;
			var workFlow = PwdiProjectPresentationDms.Dms.Provider.Workflow.GetFolderWorkflow(f.OdmaId, workflows);
			if (workFlow != null)
			{
				var states = PwdiProjectPresentationDms.Dms.Provider.Workflow.GetWorkflowStates(workFlow);
				if (states.Any())
				{
					var docState = PwdiProjectPresentationDms.Dms.Provider.Workflow.GetDocumentWorkflowState(documentOdmaid, states);
					if (docState != null)
					{
						if (docState.Id != states.First().Id)
						{
							PwdiProjectPresentationDms.Dms.Provider.Workflow.SetDocumentState(documentOdmaid, states.First(), "");
						}
					}
				}
			}
		}

		/// <summary>
		/// Moves the temp file back only when the original is gone and the temp file exists, so
		/// after a copy (original still present) nothing moves. Errors are logged, not thrown.
		/// </summary>
		private static void RestoreMovedFile(string tempName, string fileName)
		{
			try
			{
				if (!System.IO.File.Exists(fileName) && System.IO.File.Exists(tempName))
				{
					System.IO.File.Move(tempName, fileName);
				}
			}
			catch
			{
				PwdiProjectPresentationDms.Dms.Provider.WriteError("Cannot restore the file from temporary location: " + fileName);
			}
		}

		/// <summary>
		/// New names are imported through ImportFile. For an existing document, the new content is
		/// parked in a temp file, the document is purged, locked and optionally versioned, and the
		/// temp file then replaces the working file. On a lock or version failure it returns null
		/// after restoring the source. versionCreated is set only when a version was made.
		/// </summary>
		public static string ImportFileCreateVersion(this DmsApi.Folder f, string sourceFileName, out string versionCreated,bool allowCreateVersion, bool unlock = true, string versionName = null)
		{
			using (new ScopesLogger())
			{
				// The existing document is matched by file name alone; see FindDocument for how
				// duplicates are settled.
				string odmaid = f.FindDocument(Path.GetFileName(sourceFileName));
			versionCreated = null;
			if (string.IsNullOrEmpty(odmaid))
			{
				odmaid = f.ImportFile(sourceFileName, unlock);
					f.SetInitialWorkflowState(odmaid);
			}
			else
			{
					// GetTempFileName creates an empty file; it is deleted so the Copy and Move
					// below, which do not overwrite, can use the name.
					string tempName = Path.GetTempFileName();
					System.IO.File.Delete(tempName);
					string existingName = PwdiProjectPresentationDms.Dms.Provider.PathFromOdmaId(odmaid);
					string originalName = sourceFileName;
					// Paths are compared case-insensitively. When they differ, the source is only
					// copied and stays in place.
					if (Path.GetFullPath(sourceFileName).ToLower() != Path.GetFullPath(existingName).ToLower())
					{
						System.IO.File.Copy(sourceFileName, tempName);
						// change current pw local name to existing one to prevent document locking inside Move operation
						sourceFileName = existingName;
					}
					else
						try
						{
							// When the source is the document's own working file, it is moved
							// aside so the purge, lock and version steps run without the new
							// content in place. Copy is the fallback if the move fails.
							System.IO.File.Move(sourceFileName, tempName);
						}
						catch
						{
							PwdiProjectPresentationDms.Dms.Provider.WriteError("Cannot move the file to temporary location, using copy instead");
							try
							{
								System.IO.File.Copy(sourceFileName, tempName);
							}
							catch
							{
								PwdiProjectPresentationDms.Dms.Provider.WriteError("Cannot copy the file to temporary location, using copy instead");
							}
						}


					// Purge runs before Lock, and the version is created only while the lock is
					// held.
					PwdiProjectPresentationDms.Dms.Provider.Document.Purge(odmaid);
					if (!PwdiProjectPresentationDms.Dms.Provider.Document.Lock(odmaid))
					{
						Ump.Provider.WriteError(
							string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Cannot_lock_existing_document_while_import_for__0,
								sourceFileName), true);
						RestoreMovedFile(tempName, originalName);
						return null;
					}
					if (allowCreateVersion)
					{
						// An empty versionName is passed as null.
						string res = PwdiProjectPresentationDms.Dms.Provider.Document.CreateVersion(odmaid, String.IsNullOrEmpty(versionName) ? null : versionName);
						if (string.IsNullOrEmpty(res))
						{
							Ump.Provider.WriteError(
					string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Failed_to_create_version_while_import_for__0, sourceFileName), true);
							PwdiProjectPresentationDms.Dms.Provider.Document.UnLock(odmaid, true);
							RestoreMovedFile(tempName, originalName);
							return null;
						}
						versionCreated = res;
					}

					try
					{
						// The parked content replaces the file at sourceFileName, which by now is
						// the DMS working path in the copy case.
						if (System.IO.File.Exists(tempName))
						{
							System.IO.File.Delete(sourceFileName);
							System.IO.File.Move(tempName, sourceFileName);
						}
					}
					catch
					{
						Ump.Provider.WriteError(
				string.Format(LocalizedStrings.DmsExtensions_ImportFileCreateVersion_Failed_to_overwrite_the_existing_document_while_import_for__0, sourceFileName), true);
					}

					// Both new and existing documents end up passing through this workflow reset.
					f.SetInitialWorkflowState(odmaid);

					if (unlock)
					{
						PwdiProjectPresentationDms.Dms.Provider.Document.UnLock(odmaid, true);
					}
			}
			return odmaid;
			}
		}

		/// <summary>
		/// Returns null when the folder is not PW-mapped, when it cannot be resolved, or when the
		/// user cancels or skips. A null createversion is the only stop signal; the boolean result
		/// of GetOverWriteOptions is ignored.
		/// </summary>
		public static string PublishFile(this ProjectFolder pf, string sourceFileName, out string versionCreated, ref FileOperationDialogParams dialogParams, bool unlock = true, string versionName = null)
		{
			versionCreated = null;
			if (pf.MappedRepositoryFolder == null || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
			{
				return null;
			}
			PwdiProjectPresentationDms.Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));
			bool? createversion;
			pf.GetOverWriteOptions(sourceFileName, out createversion, ref dialogParams);
			if (!createversion.HasValue)
			{
				return null;
			}

			return pf.GetFolder().ImportFileCreateVersion(sourceFileName, out versionCreated, createversion.Value, unlock, versionName);
		}

		/// <summary>
		/// Share counterpart of the dialog-driven publish. CreateFile receives the negation of the
		/// chosen create-version flag, and the HTTP status is discarded.
		/// </summary>
		public static File PublishFileToShare(this ProjectFolder pf, string sourceFileName, ref FileOperationDialogParams dialogParams)
		{
			if (pf.MappedRepositoryFolder == null || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Share)
			{
				return null;
			}

			PwdiProjectPresentationDms.Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));
			Folder share = pf.GetShareFolder();
			if (share == null)
			{
				return null;
			}

			bool? createversion;
			pf.GetOverWriteOptions(sourceFileName, out createversion, ref dialogParams);
			if (!createversion.HasValue)
			{
				return null;
			}

			HttpStatusCode result;
			return pf.GetShareFolder().CreateFile(sourceFileName, out result, !createversion.Value);
		}

		/// <summary>
		/// Non-interactive variant: the caller supplies createVersion, and no overwrite check is
		/// made.
		/// </summary>
		public static string PublishFile(this ProjectFolder pf, string sourceFileName, out string versionCreated, bool createVersion, bool unlock = true, string versionName = null)
		{
			if (pf.MappedRepositoryFolder == null || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
			{
				versionCreated = null;
				return null;
			}
			PwdiProjectPresentationDms.Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));
			return pf.GetFolder().ImportFileCreateVersion(sourceFileName, out versionCreated, createVersion, unlock, versionName);
		}

		/// <summary>
		/// Non-interactive share publish; as above, the inverted createVersion flag goes to
		/// CreateFile.
		/// </summary>
		public static File PublishFileToShare(this ProjectFolder pf, string sourceFileName, bool createVersion)
		{
			if (pf.MappedRepositoryFolder == null || pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Share)
			{
				return null;
			}
			PwdiProjectPresentationDms.Dms.Provider.WriteInfo(string.Format("#Publishing: {0}", sourceFileName));
			Folder share = pf.GetShareFolder();
			if (share == null)
			{
				return null;
			}


			HttpStatusCode result;
			return share.CreateFile(sourceFileName, out result, !createVersion);
		}

		/// <summary>
		/// invalidFolder stays true unless the mapped folder resolves, and repository types other
		/// than Share and PW always leave it true. Names compare case-insensitively. PW documents
		/// also have to exist on the DMS at their working path.
		/// </summary>
		private static bool CheckFileExists(this ProjectFolder pf, string fileName, out bool invalidFolder)
		{
			invalidFolder = true;
			if (pf.MappedRepositoryFolder == null)
			{
				return false;
			}

			if (pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Share)
			{
				Folder pfcurrent = pf.GetShareFolder();
				if (pfcurrent == null)
				{
					return false;
				}
				invalidFolder = false;
				foreach (File f in pfcurrent.Files)
				{
					if (f.Name.ToLower() == Path.GetFileName(fileName).ToLower())
					{
						return true;
					}
				}
			}
			else if (pf.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
			{
				DmsApi.Folder folder = pf.GetFolder();
				if (folder == null)
				{
					return false;
				}
				invalidFolder = false;
				foreach (DmsDocument doc in folder.Documents)
				{
					if (doc.FileName.ToLower() == Path.GetFileName(fileName).ToLower() && PwdiProjectPresentationDms.Dms.Provider.IsExistOnDms(doc.WorkDirFilePath))
					{
						return true;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// When the file does not exist, createVersion is false, or null if the folder is invalid.
		/// When it does exist, the dialog's choice decides: Cancel gives null and returns false,
		/// Skip gives null and returns true, CreateVersion gives true, and anything else leaves
		/// false. The updated dialogParams go back through ref, so later calls reuse
		/// lastFileOperation without a dialog when askAgainIfExists is off.
		/// </summary>
		public static bool GetOverWriteOptions(this ProjectFolder pf, string filePath,
			out bool? createVersion, ref FileOperationDialogParams dialogParams)
		{
			createVersion = false;
			bool invalidFolder;
			if (!pf.CheckFileExists(filePath, out invalidFolder))
			{
				if (invalidFolder)
				{
					createVersion = null;
				}
				return true;
			}
			if (dialogParams.askAgainIfExists)
			{
                FileOperationDialog dialog = new FileOperationDialog {fileName = System.IO.Path.GetFileName(filePath), dialogParams = dialogParams};
                dialog.ShowDialog();
				dialogParams = dialog.dialogParams;
			}

			switch (dialogParams.lastFileOperation)
			{
				case FileOperation.Cancel:
					createVersion = null;
					return false;

				case FileOperation.Skip:
					createVersion = null;
					return true;

				case FileOperation.CreateVersion:
					createVersion = true;
					break;
			}
			return true;
		}

		/// <summary>
		/// Returns null for non-share folders. It returns the initial name when no file clashes,
		/// otherwise the first free "name(i)ext" with i from 1 to 999, placed in the initial name's
		/// directory. For example, "C:\w\a.dwg", with a.dwg and a(1).dwg on the share, gives
		/// "C:\w\a(2).dwg". Comparisons are case-sensitive.
		/// </summary>
		public static string GetNextAvaliableNameOnShare(this ProjectFolder pf, string initialFileName)
		{
			if (pf.MappedRepositoryFolder == null)
			{
				return null;
			}
			if (pf.MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Share)
			{
				return null;
			}
			Folder pfcurrent = pf.GetShareFolder();
			if (pfcurrent == null)
			{
				return null;
			}
			string filenameWithoutExt = Path.GetFileNameWithoutExtension(initialFileName);
			// The prefix filter narrows the share listing once, so each probe searches only this
			// list.
			var similarNames = pfcurrent.Files.Where(f => f.Name.StartsWith(filenameWithoutExt)).ToList();
			if (!similarNames.Any())
			{
				return initialFileName;
			}
			string ext = Path.GetExtension(initialFileName);
			File existingFile = similarNames.FirstOrDefault(f => f.Name == filenameWithoutExt + ext);
			if (existingFile == null)
			{
				return initialFileName;
			}

			string dir = Path.GetDirectoryName(initialFileName);

			for (int i = 1; i < 1000; i++)
			{
				string nameToProbe = filenameWithoutExt + "(" + i + ")" + ext;
				if (similarNames.FirstOrDefault(f => f.Name == nameToProbe) == null)
				{
					return Path.Combine(dir, nameToProbe);
				}
			}

			// Reached only when all 999 suffixed names are taken.
			return initialFileName;
		}

		/// <summary>
		/// No match gives null and one match is returned as is. With several matches, the first
		/// that is not an older version is returned, or null if all are versions.
		/// </summary>
		public static string FindDocument(this DmsApi.Folder f, string filename)
		{
			List<string> files = PwdiProjectPresentationDms.Dms.Provider.Folder.FindDocument(f.OdmaId, filename);
			switch (files.Count)
			{
				case 0:
					return null;
				case 1:
					return files[0];
				default:
					foreach (string file in files)
					{
						if (!file.IsVersion())
						{
							return file;
						}
					}
					return null;
			}
		}

		/// <summary>
		/// True when the id's version differs from the latest version, which is also how
		/// GetVersionName decides to show a suffix.
		/// </summary>
		public static bool IsVersion(this string odmaid)
		{
			string latest = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetLatestVersion(odmaid);
			string version = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetVersion(odmaid);
			return latest != version;
		}

		public static bool IsAssociatedWithConnect(this Project project)
		{
			return !string.IsNullOrEmpty(project.ConnectProjectId);
		}

		/// <summary>
		/// Matches paths whose file sits in a folder named "dms" plus 5 digits or "d" plus 7
		/// digits, optionally under a "ver" plus 5 digits subfolder, case-insensitively. Both
		/// "C:\w\dms12345\a.dwg" and "C:\w\d1234567\ver00002\a.dwg" match.
		/// </summary>
		public static bool LooksLikeDmsPath(this string sPath)
		{
			String reDmsPath = @"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$";

			Regex rRegex = new Regex(reDmsPath, RegexOptions.IgnoreCase);
			return rRegex.IsMatch(sPath);
		}

		/// <summary>
		/// Same pattern, but the "ver" plus 5 digits folder is required, so "C:\w\dms12345\a.dwg"
		/// does not match.
		/// </summary>
		public static bool LooksLikeDmsVersionPath(this string sPath)
		{
			String reDmsPath = @"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})\\[^\\]+$";

			Regex rRegex = new Regex(reDmsPath, RegexOptions.IgnoreCase);
			return rRegex.IsMatch(sPath);
		}

		public static bool IsRevitServerItem(this ProjectItem pi)
		{
			return pi.Document != null && pi.Document.Repository.RepositoryType == RepositoryType.RsXREF;
		}

		/// <summary>
		/// Null and UNC paths are returned as given. A drive path such as "X:\p\a.dwg" on a drive
		/// mapped to "\\srv\s" becomes "\\srv\s\p\a.dwg". Non-drive roots or a failed lookup return
		/// the normalized full path. On an exception the error is logged and the value, normalized
		/// as far as it got, is returned.
		/// </summary>
		public static String GetNetworkPathFromMappedDrivePath(String mappedDrivePath)
		{
			try
			{
				if (mappedDrivePath == null)
					return mappedDrivePath;
				if (mappedDrivePath.StartsWith(@"\\"))
					return mappedDrivePath;

				mappedDrivePath = Path.GetFullPath(mappedDrivePath);
				string driveRoot = Path.GetPathRoot(mappedDrivePath);
				if (mappedDrivePath.Length < driveRoot.Length)
					return mappedDrivePath;

				string pathInDrive = mappedDrivePath.Substring(driveRoot.Length);
				// Only roots in drive-letter form ("X:\") can be passed to the networking call.
				if (driveRoot.Length < 2 || driveRoot[1] != ':')
					return mappedDrivePath;

				// "X:\" is trimmed to "X:", the form the native call expects.
				string networkRoot = driveRoot.TrimEnd('\\');
				string drive = networkRoot.TrimEnd('/');
				StringBuilder sb = new StringBuilder(256);
				int size = sb.Capacity;
				if (WNetGetConnection(drive, sb, ref size) != 0)
				{
					return mappedDrivePath;
				}
				string remotePath = sb.ToString();
				string fullPath = Path.Combine(remotePath, pathInDrive);
				return fullPath;
			}
			catch
			{
				PwdiProjectPresentationDms.Dms.Provider.WriteError("Error while path resolution for:" + mappedDrivePath);
			}

			return mappedDrivePath;
		}

		/// <summary>
		/// Pulls the text between "errorMessage":" and the next quote out of Detail. For example,
		/// {"errorMessage":"No access"} gives "No access". If either marker is missing, it falls
		/// back to ex.Message.
		/// </summary>
		public static string GetUserErrorMessage(this ConnectClientAPIException ex)
		{
			string errPrefix = "\"errorMessage\":\"";

			int i = ex.Detail.IndexOf(errPrefix);
			if (-1 == i)
			{
				return ex.Message;
			}
			i += errPrefix.Length;
			int j = ex.Detail.IndexOf("\"", i);
			if (-1 == j)
			{
				return ex.Message;
			}

			return ex.Detail.Substring(i, j - i);
		}
	}
}
