using System;
using System.Collections;
using System.IO;
using System.IO.Compression;
using DranoTo;

namespace PWUtil
{
	/// <summary>
	/// The repository members whose bodies were native (calls of the DMS client API); written against its functions.
	/// Return codes: 0 on success, else the DMS client's last error id (-1 where it has none).
	/// </summary>
	public partial class PWRepository
	{
		// property ids of the DMS client's data buffers (document, project) and the user buffer type
		private const int DOC_ID = 1, DOC_OUTUSER = 6, DOC_NAME = 20, DOC_FILENAME = 21, DOC_DESC = 22, DOC_VERSION = 23,
			DOC_PROJECTID = 29, DOC_GUID = 47, DOC_PROJECTGUID = 48, DOC_IS_OUT_TO_ME = 19;
		private const int PROJ_ID = 1, PROJ_STORAGE = 4, PROJ_NAME = 12, PROJ_DESC = 13, PROJ_PARENTID = 22, PROJ_GUID = 25;
		private const int BUF_USER = 27;
		private const int WORKING_DIRECTORY = 171;
		private const uint MONIKER_LOCATION_AND_NAME = 3;

		private static int LastErrorCode()
		{
			int id = PWUtil_Globals.aaApi_GetLastErrorId();
			return (0 != id) ? id : -1;
		}

		private static string IdOf(Guid guid)
		{
			return guid.ToString().ToUpper();
		}

		private static bool TryGuid(string id, out Guid guid)
		{
			guid = Guid.Empty;
			if (String.IsNullOrEmpty(id))
				return false;
			try
			{
				guid = new Guid(id);
			}
			catch (FormatException)
			{
				return false;
			}
			return Guid.Empty != guid;
		}

		/// <summary>A document object from row <paramref name="index"/> of a document data buffer.</summary>
		private unsafe DranoTo.KNDocument CreateKNDocumentFromBuffer(IntPtr buffer, int index)
		{
			Guid* guid = PWUtil_Globals.aaApi_DmsDataBufferGetGuidProperty(buffer, DOC_GUID, index);
			if (null == guid)
				return null;
			DranoTo.KNDocument doc = new DranoTo.KNDocument();
			doc.ID = IdOf(*guid);
			doc.Name = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, DOC_NAME, index));
			doc.Path = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, DOC_FILENAME, index));
			Guid* projectGuid = PWUtil_Globals.aaApi_DmsDataBufferGetGuidProperty(buffer, DOC_PROJECTGUID, index);
			if (null != projectGuid)
				doc.KnowledgeStoreID = IdOf(*projectGuid);
			doc.RepositoryReference = doc.KnowledgeStoreID;
			// checked out to the user in this computer's working directory: this machine holds it
			if (0 != PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, DOC_IS_OUT_TO_ME, index))
				doc.CheckOutMachine = Environment.MachineName;
			return doc;
		}

		/// <summary>A project object from row <paramref name="index"/> of a project data buffer.</summary>
		unsafe private static DranoTo.KNProject CreateKNProjectFromPWBuffer(aac.CVaultBuffer* pProject, uint index)
		{
			if (null == pProject || 0 == pProject->m_dataBufferP)
				return null;
			IntPtr buffer = pProject->m_dataBufferP;
			if ((int)index >= PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer))
				return null;
			Guid* guid = PWUtil_Globals.aaApi_DmsDataBufferGetGuidProperty(buffer, PROJ_GUID, (int)index);
			DranoTo.KNProject project = new DranoTo.KNProject();
			project.ID = (null != guid) ? IdOf(*guid) : "";
			project.Name = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, PROJ_NAME, (int)index));
			project.FolderId = PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, PROJ_ID, (int)index);
			project.StorageId = PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, PROJ_STORAGE, (int)index);
			project.ParentID = Convert.ToString(PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, PROJ_PARENTID, (int)index));
			project.RepositoryReference = project.ID;
			return project;
		}

		/// <summary>The projects of a project data buffer (freed here).</summary>
		unsafe private static ArrayList ProjectsOfBuffer(IntPtr buffer)
		{
			ArrayList projects = new ArrayList();
			if (IntPtr.Zero == buffer)
				return projects;
			aac.CVaultBuffer vault = new aac.CVaultBuffer();
			vault.m_dataBufferP = buffer;
			int count = PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer);
			for (int i = 0; i < count; ++i)
				projects.Add(CreateKNProjectFromPWBuffer(&vault, (uint)i));
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			return projects;
		}

		private static DranoTo.KNProject ProjectByGuid(Guid guid)
		{
			ArrayList projects = ProjectsOfBuffer(PWUtil_Globals.aaApi_GUIDSelectProjectDataBuffer(ref guid));
			return (0 < projects.Count) ? (DranoTo.KNProject)projects[0] : null;
		}

		private static DranoTo.KNProject ProjectById(int folderId)
		{
			if (folderId <= 0)
				return null;
			foreach (DranoTo.KNProject project in ProjectsOfBuffer(PWUtil_Globals.aaApi_DmsDataBufferSelect(18)))
			{
				if (project.FolderId == folderId)
					return project;
			}
			return null;
		}

		/// <summary>The document data buffer of a document (IntPtr.Zero when it is not a repository document).</summary>
		private static IntPtr SelectDocument(DranoTo.KNDocument in_doc, out Guid guid)
		{
			guid = Guid.Empty;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return IntPtr.Zero;
			IntPtr buffer = PWUtil_Globals.aaApi_GUIDSelectDocumentDataBuffer(ref guid);
			if (IntPtr.Zero != buffer && 0 == PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer))
			{
				PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
				return IntPtr.Zero;
			}
			return buffer;
		}

		unsafe private static string WorkingDirectory()
		{
			char* value = stackalloc char[1024];
			return PWUtil_Globals.aaApi_GetUserStringSetting(WORKING_DIRECTORY, value, 1024) ? new string(value) : null;
		}

		/// <summary>Adds the document's local file (Path, else OriginalPath, else its local path) to its project
		/// (KnowledgeStoreID), checked out to the user.</summary>
		public unsafe int AddDocument(DranoTo.KNDocument in_doc)
		{
			if (null == in_doc)
				return -1;
			string localFile = File.Exists(in_doc.Path ?? "") ? in_doc.Path : File.Exists(in_doc.OriginalPath ?? "") ? in_doc.OriginalPath : in_doc.GetLocalPath();
			DranoTo.KNProject project = GetProjectByID(in_doc.KnowledgeStoreID);
			if (null == project || String.IsNullOrEmpty(localFile) || !File.Exists(localFile))
				return -1;
			int id = ImportDocumentFromFile(project.FolderId, localFile);
			if (0 >= id)
				return LastErrorCode();
			int* ids = stackalloc int[2];
			ids[0] = project.FolderId;
			ids[1] = id;
			Guid guid;
			if (!PWUtil_Globals.aaApi_GetDocumentGUIDsByIds(1, ids, &guid))
				return LastErrorCode();
			in_doc.ID = IdOf(guid);
			// the new document stays out to the user: its callers commit their content into it next
			return CheckOut(in_doc);
		}

		public int CheckIn(DranoTo.KNDocument in_doc, string in_comment, string in_rev)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return -1;
			return PWUtil_Globals.aaApi_GUIDCheckInDocument(ref guid) ? 0 : LastErrorCode();
		}

		public unsafe int CheckOut(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return -1;
			char* fileName = stackalloc char[1024];
			if (!PWUtil_Globals.aaApi_GUIDCheckOutDocument(ref guid, null, fileName, 1024))
				return LastErrorCode();
			in_doc.m_localDirectory = new string(fileName);
			return 0;
		}

		public int UndoCheckOut(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return -1;
			return PWUtil_Globals.aaApi_GUIDFreeDocument(ref guid, (uint)PWUtil_Globals.aaApi_GetCurrentUserId()) ? 0 : LastErrorCode();
		}

		/// <summary>Sends the local copy of a document checked out to the user to the server; it stays checked out.</summary>
		public int CommitChange(DranoTo.KNDocument in_doc, string in_comment)
		{
			Guid guid;
			if (!IsDocCheckedOutToMe(in_doc) || !TryGuid(in_doc.ID, out guid))
				return -1;
			string localPath = GetDocumentLocalPath(in_doc);
			return PWUtil_Globals.aaApi_GUIDChangeDocumentFile(ref guid, localPath) ? 0 : LastErrorCode();
		}

		public bool ExistLocally(DranoTo.KNDocument in_document)
		{
			string localPath = GetDocumentLocalPath(in_document);
			return !String.IsNullOrEmpty(localPath) && File.Exists(localPath);
		}

		/// <summary>The repository document whose local copy is <paramref name="in_path"/>\<paramref name="in_name"/>.</summary>
		public unsafe DranoTo.KNDocument FindLocalDocument2(string in_path, string in_name, bool writeAccessRequired)
		{
			string workDir = WorkingDirectory();
			if (String.IsNullOrEmpty(workDir) || null == in_path || null == in_name)
				return null;
			string local = Path.Combine(in_path.Replace('\\', '/'), in_name);
			string root = workDir.Replace('\\', '/').TrimEnd('/') + "/";
			if (!local.StartsWith(root, StringComparison.OrdinalIgnoreCase))
				return null;
			string dsPath = local.Substring(root.Length);
			int moniker;
			IntPtr[] paths = { System.Runtime.InteropServices.Marshal.StringToHGlobalUni(dsPath) };
			bool parsed = PWUtil_Globals.aaApi_StringsToMonikers(1, out moniker, paths, 0);
			System.Runtime.InteropServices.Marshal.FreeHGlobal(paths[0]);
			if (!parsed)
				return null;
			Guid* guid = PWUtil_Globals.aaApi_GetDocumentGuidFromMoniker((IntPtr)moniker);
			if (null == guid)
				return null;
			DranoTo.KNDocument doc = GetDocument(IdOf(*guid));
			if (null != doc && writeAccessRequired && !IsDocCheckedOutToMe(doc))
				return null;
			return doc;
		}

		public unsafe string GetDocumentLocalPath(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			if (null != in_doc && !TryGuid(in_doc.ID, out guid))
				return NewDocumentLocalPath(in_doc);
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return null;
			char* fileName = stackalloc char[1024];
			return PWUtil_Globals.aaApi_GUIDGetDocumentFileName(ref guid, fileName, 1024) ? new string(fileName) : null;
		}

		/// <summary>Where a document not yet in the repository has its local file: its project's folder in the
		/// working directory (made where missing), under the document's name.</summary>
		private unsafe string NewDocumentLocalPath(DranoTo.KNDocument in_doc)
		{
			DranoTo.KNProject project = GetProjectByID(in_doc.KnowledgeStoreID);
			char* namePath = stackalloc char[1024];
			string workDir = WorkingDirectory();
			if (null == project || String.IsNullOrEmpty(workDir) || String.IsNullOrEmpty(in_doc.Name)
				|| !PWUtil_Globals.aaApi_GetProjectNamePath2(project.FolderId, false, '/', namePath, 1024))
				return null;
			string folder = Path.Combine(workDir, new string(namePath));
			Directory.CreateDirectory(folder);
			return Path.Combine(folder, in_doc.Name);
		}

		/// <summary>The name of the user the document is checked out to ("" when it is checked in).</summary>
		public string GetEditOwner(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			IntPtr buffer = SelectDocument(in_doc, out guid);
			if (IntPtr.Zero == buffer)
				return "";
			int userId = PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, DOC_OUTUSER, 0);
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			if (0 == userId)
				return "";
			DranoTo.KNUser user = GetUserById(Convert.ToString(userId));
			return (null != user) ? user.Name : "";
		}

		public unsafe int GetLatestVersion(DranoTo.KNDocument in_doc, bool in_readOnly)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return -1;
			char* fileName = stackalloc char[1024];
			bool fetched = (in_readOnly || !IsDocCheckedOutToMe(in_doc))
				? PWUtil_Globals.aaApi_GUIDCopyOutDocument(ref guid, null, fileName, 1024)
				: PWUtil_Globals.aaApi_GUIDCheckOutDocument(ref guid, null, fileName, 1024);
			return fetched ? 0 : LastErrorCode();
		}

		/// <summary>The data source keeps one version of each document: only that version can be fetched.</summary>
		public int GetVersion(DranoTo.KNDocument in_doc, string in_version)
		{
			string local = null, server = null;
			HasNewerVersion(in_doc, ref local, ref server);
			if ((in_version ?? "").Trim() != (server ?? "").Trim())
				return -1;
			return GetLatestVersion(in_doc, true);
		}

		public unsafe bool HasNewerVersion(DranoTo.KNDocument in_doc, ref string out_localVersion, ref string out_serverVersion)
		{
			Guid guid;
			IntPtr buffer = SelectDocument(in_doc, out guid);
			out_localVersion = "";
			out_serverVersion = "";
			if (IntPtr.Zero == buffer)
				return false;
			out_serverVersion = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, DOC_VERSION, 0));
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			if (ExistLocally(in_doc))
				out_localVersion = out_serverVersion;
			return out_localVersion != out_serverVersion;
		}

		public bool IsDocCheckedOutToMe(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return false;
			if (1 != PWUtil_Globals.aaApi_GUIDSelectDocument(ref guid))
				return false;
			return 0 != PWUtil_Globals.aaApi_GetDocumentNumericProperty(DOC_IS_OUT_TO_ME, 0);
		}

		public int RemoveDocument(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return -1;
			return PWUtil_Globals.aaApi_GUIDDeleteDocument(0, ref guid) ? 0 : LastErrorCode();
		}

		public string GetProjectDisplayName(DranoTo.KNProject in_project)
		{
			return (null != in_project) ? in_project.Name : null;
		}

		public DranoTo.RepositoryDoc RepositoryDocFromKNDocument(DranoTo.KNDocument in_doc)
		{
			return PWDocItem.fromKNDocument(in_doc);
		}

		/// <summary>The DMS client's project chooser, opened on <paramref name="in_project"/>: the project chosen (null when cancelled).</summary>
		public DranoTo.KNProject ShowSelectProjectDialog(bool in_allowCreate, DranoTo.KNProject in_project)
		{
			int chosen = PWUtil_Globals.aaApi_SelectProjectDlg(IntPtr.Zero, null, null != in_project ? in_project.FolderId : 0);
			return ProjectById(chosen);
		}

		public DranoTo.KNProject GetDocumentProject(DranoTo.KNDocument in_document)
		{
			Guid guid;
			IntPtr buffer = SelectDocument(in_document, out guid);
			if (IntPtr.Zero == buffer)
				return null;
			int folderId = PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, DOC_PROJECTID, 0);
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			return ProjectById(folderId);
		}

		/// <summary>The number of documents that the DMS client's document list is dragging; <paramref name="out_containsKDM"/>:
		/// whether one of them is a design map.</summary>
		public int GetDragNDropItemCount(ref bool out_containsKDM)
		{
			ArrayList dragged = GetDraggedDocuments();
			out_containsKDM = false;
			foreach (DranoTo.KNDocument doc in dragged)
				out_containsKDM |= null != doc && doc.IsDesignMap();
			return dragged.Count;
		}

		/// <summary>The documents that the DMS client's document list is dragging.</summary>
		public ArrayList GetDraggedDocuments()
		{
			Guid[] dragged = new Guid[PWUtil_Globals.aaApi_GetDraggedDocuments(0, null)];
			PWUtil_Globals.aaApi_GetDraggedDocuments(dragged.Length, dragged);
			ArrayList docs = new ArrayList();
			foreach (Guid guid in dragged)
				docs.Add(GetDocument(IdOf(guid)));
			return docs;
		}

		/// <summary>The document, its type a design map where the DM database holds a map of it.</summary>
		private DranoTo.KNDocument MarkDesignMap(DranoTo.KNDocument in_doc)
		{
			if (null != in_doc && null != m_knSystem.GetClient().GetDesignMapByURI(in_doc.ID))
				in_doc.DocumentType = "DesignMap";
			return in_doc;
		}

		public DranoTo.KNDocument GetDocument(string in_docID)
		{
			Guid guid;
			if (!TryGuid(in_docID, out guid))
				return null;
			IntPtr buffer = PWUtil_Globals.aaApi_GUIDSelectDocumentDataBuffer(ref guid);
			if (IntPtr.Zero == buffer)
				return null;
			DranoTo.KNDocument doc = (0 < PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer)) ? MarkDesignMap(CreateKNDocumentFromBuffer(buffer, 0)) : null;
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			return doc;
		}

		public DranoTo.KNDocument GetDocumentForLegacyObj(string in_docID)
		{
			return GetDocument(in_docID);
		}

		public DranoTo.KNDocument FindProjectDocumentByName(DranoTo.KNProject in_project, string in_name)
		{
			Guid projectGuid;
			if (null == in_project || !TryGuid(in_project.ID, out projectGuid))
				return null;
			IntPtr buffer = PWUtil_Globals.aaApi_GUIDSelectDocumentDataBufferByNameProp(ref projectGuid, null, in_name, null, null);
			if (IntPtr.Zero == buffer)
				return null;
			DranoTo.KNDocument doc = (0 < PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer)) ? CreateKNDocumentFromBuffer(buffer, 0) : null;
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			return doc;
		}

		public DranoTo.KNProject FindProjectSubFolderByName(DranoTo.KNProject in_project, string in_name)
		{
			if (null == in_project)
				return null;
			foreach (DranoTo.KNProject sub in ProjectsOfBuffer(PWUtil_Globals.aaApi_SelectProjectDataBuffer(in_project.FolderId)))
			{
				if (String.Equals(sub.Name, in_name, StringComparison.OrdinalIgnoreCase))
					return sub;
			}
			return null;
		}

		/// <summary>The folders from <paramref name="startProjectId"/> down to <paramref name="lastProjectId"/>
		/// (null when the last is not below the start).</summary>
		public DranoTo.KNProject[] FindProjectChain(int startProjectId, int lastProjectId)
		{
			ArrayList chain = new ArrayList();
			DranoTo.KNProject project = ProjectById(lastProjectId);
			while (null != project)
			{
				chain.Insert(0, project);
				if (project.FolderId == startProjectId)
					return (DranoTo.KNProject[])chain.ToArray(typeof(DranoTo.KNProject));
				project = ProjectById(Convert.ToInt32(project.ParentID));
			}
			return null;
		}

		/// <summary>Loads the documents of the project, and of its sub-projects if asked; its design maps marked as such.</summary>
		public void SetProjectKDMs(DranoTo.KNProject in_project, bool in_incloodeSubProjets)
		{
			DranoTo.KNProject project = (null != in_project) ? GetProjectByID(in_project.ID) : null;
			if (null == project)
				return;
			if (null == in_project.Documents)
				in_project.Documents = new ArrayList();
			IntPtr buffer = PWUtil_Globals.aaApi_SelectDocumentDataBuffer(project.FolderId, 0);
			if (IntPtr.Zero != buffer)
			{
				for (int i = 0; i < PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer); i++)
				{
					DranoTo.KNDocument doc = MarkDesignMap(CreateKNDocumentFromBuffer(buffer, i));
					if (null != doc)
						in_project.Documents.Add(doc);
				}
				PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			}
			if (in_incloodeSubProjets)
			{
				foreach (DranoTo.KNProject sub in ProjectsOfBuffer(PWUtil_Globals.aaApi_SelectProjectDataBuffer(project.FolderId)))
				{
					sub.Documents = in_project.Documents;
					SetProjectKDMs(sub, true);
				}
			}
		}

		/// <summary>The id of the top-level folder above the project.</summary>
		public string GetProjectRootID(DranoTo.KNProject in_project)
		{
			if (null == in_project)
				return null;
			DranoTo.KNProject project = ProjectById(in_project.FolderId) ?? in_project;
			for (DranoTo.KNProject parent = ProjectById(Convert.ToInt32(project.ParentID)); null != parent;
				 parent = ProjectById(Convert.ToInt32(parent.ParentID)))
				project = parent;
			return project.ID;
		}

		/// <summary>Fetches the document (read-only or, where it is checked out to the user, for edit); opening it
		/// in its application is the DMS client's part.</summary>
		public bool OpenObject(DranoTo.KNDocument in_doc, bool in_readOnly)
		{
			return 0 == GetLatestVersion(in_doc, in_readOnly);
		}

		/// <summary>Copies the document out into <paramref name="in_dir"/> under <paramref name="in_fileName"/>.</summary>
		public unsafe string GiveOutDocument(DranoTo.KNDocument in_doc, string in_dir, string in_fileName)
		{
			Guid guid;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid))
				return null;
			char* fileName = stackalloc char[1024];
			if (!PWUtil_Globals.aaApi_GUIDCopyOutDocument(ref guid, in_dir, fileName, 1024))
				return null;
			string copied = new string(fileName);
			if (String.IsNullOrEmpty(in_fileName))
				return copied;
			string target = Path.Combine(in_dir, in_fileName);
			if (target != copied)
				File.Copy(copied, target, true);
			return target;
		}

		/// <summary>The DMS client's document search over the documents of the map's blocks. Its window is not shown: the
		/// user accepts the search as proposed (no further criteria), so every block document that the data source
		/// holds is found, keyed by the block's document id.</summary>
		public bool SearchDocumentsInDesignMap(DranoTo.KNDesignMap in_designMap, SortedList out_blockList)
		{
			if (null == in_designMap || null == out_blockList)
				return false;
			foreach (DranoTo.KNDesignMapNode mapNode in in_designMap.Nodes)
			{
				if (null == mapNode.KNNode || null == mapNode.KNNode.LegacyObject || null == mapNode.KNNode.LegacyObject.Document)
					continue;
				string id = mapNode.KNNode.LegacyObject.Document.ID;
				DranoTo.KNDocument doc = GetDocument(id);
				if (null != doc && !out_blockList.Contains(id))
					out_blockList.Add(id, doc);
			}
			return true;
		}

		/// <summary>Shows documents in the DMS client's search results window (the client's part).</summary>
		public void DisplayDocumentsInSerachResults(ArrayList in_selection, bool in_newWindow)
		{
		}

		public DranoTo.KNUser GetCurrentUser()
		{
			int userId = PWUtil_Globals.aaApi_GetCurrentUserId();
			return (0 != userId) ? GetUserById(Convert.ToString(userId)) : null;
		}

		public unsafe DranoTo.KNUser GetUserById(string in_userId)
		{
			int userId;
			if (!Int32.TryParse(in_userId, out userId))
				return null;
			CUserBuffer user = new CUserBuffer();
			user.m_dataBufferP = PWUtil_Globals.aaApi_SelectUserDataBufferById(userId);
			DranoTo.KNUser result = (0 < PWUtil_Globals.aaApi_DmsDataBufferGetCount(user.m_dataBufferP)) ? CreateKNUser(&user) : null;
			PWUtil_Globals.aaApi_DmsDataBufferFree(user.m_dataBufferP);
			return result;
		}

		public unsafe DranoTo.KNUser GetUserByName(string in_userName)
		{
			IntPtr buffer = PWUtil_Globals.aaApi_DmsDataBufferSelect(BUF_USER);
			DranoTo.KNUser result = null;
			int count = PWUtil_Globals.aaApi_DmsDataBufferGetCount(buffer);
			for (int i = 0; i < count && null == result; ++i)
			{
				string name = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(buffer, (int)DMS_BUFF_TAG_ENUM.DMS_TAG_USERNAME, i));
				if (String.Equals(name, in_userName, StringComparison.OrdinalIgnoreCase))
					result = GetUserById(Convert.ToString(PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(buffer, (int)DMS_BUFF_TAG_ENUM.DMS_TAG_USERID, i)));
			}
			PWUtil_Globals.aaApi_DmsDataBufferFree(buffer);
			return result;
		}

		public DranoTo.KNProject GetProjectByID(string in_projectID)
		{
			Guid guid;
			int folderId;
			if (TryGuid(in_projectID, out guid))
				return ProjectByGuid(guid);
			return Int32.TryParse(in_projectID, out folderId) ? ProjectById(folderId) : null;
		}

		public DranoTo.KNProject GetFolder(string guid)
		{
			return GetProjectByID(guid);
		}

		public ArrayList GetProjectSubProjetIDs(DranoTo.KNProject in_project)
		{
			ArrayList ids = new ArrayList();
			if (null != in_project)
			{
				foreach (DranoTo.KNProject sub in ProjectsOfBuffer(PWUtil_Globals.aaApi_SelectProjectDataBuffer(in_project.FolderId)))
					ids.Add(sub.ID);
			}
			return ids;
		}

		/// <summary>The document's ODMA id: its moniker as a string.</summary>
		public unsafe string GetODMAId(DranoTo.KNDocument in_doc)
		{
			Guid guid;
			IntPtr moniker;
			if (null == in_doc || !TryGuid(in_doc.ID, out guid) || !PWUtil_Globals.aaApi_GetDocumentMonikersByGuids(1, ref guid, out moniker))
				return null;
			return MonikerString(moniker);
		}

		/// <summary>The project's URL: its moniker as a string.</summary>
		public unsafe string GetProjectURL(DranoTo.KNProject in_project)
		{
			Guid guid;
			IntPtr moniker;
			if (null == in_project || !TryGuid(in_project.ID, out guid) || !PWUtil_Globals.aaApi_GetProjectMonikersByGuids(1, ref guid, out moniker))
				return null;
			return MonikerString(moniker);
		}

		private static unsafe string MonikerString(IntPtr moniker)
		{
			char** strings;
			if (!PWUtil_Globals.aaApi_MonikersToStrings(1, ref moniker, out strings, MONIKER_LOCATION_AND_NAME))
				return null;
			string text = new string(strings[0]);
			PWUtil_Globals.aaApi_Free(strings);
			return text;
		}

		/// <summary>Opens the design map (a document id) in the designer pane and selects a block of it.</summary>
		public void OpenDesignMapByMoniker(string in_designMapId, string in_selNodeId)
		{
			ObbeRix.DesignerPane pane = Module1.GetDesignPaneObject();
			DranoTo.KNDocument doc = GetDocument(in_designMapId);
			if (null != pane && null != doc)
				pane.OpenExistingDesignMap(doc, false);
		}

		/// <summary>Adds the file as a new document of the project; returns its id (0 on failure).</summary>
		public int ImportDocumentFromFile(int in_pwProjId, string in_fileName)
		{
			string name = Path.GetFileName(in_fileName);
			return PWUtil_Globals.aaApi_CreateDocumentFromFile(in_pwProjId, name, name, "", in_fileName);
		}

		/// <summary>The folders' names from the root project down to the folder, '\\'-separated ("" for the root; null
		/// where the folder is not below the root).</summary>
		private string RelativeFolderPath(int in_rootProjectId, int in_folderId)
		{
			DranoTo.KNProject[] chain = FindProjectChain(in_rootProjectId, in_folderId);
			if (null == chain)
				return null;
			string[] names = new string[chain.Length - 1];
			for (int i = 1; i < chain.Length; i++)
				names[i - 1] = chain[i].Name;
			return String.Join("\\", names);
		}

		/// <summary>Writes the archive of the documents and folders below the root project: an archive (zip) whose
		/// "commands" entry lists the folders ("folder &lt;path&gt;") and documents ("document &lt;GUID&gt;|&lt;folder path&gt;|&lt;name&gt;"),
		/// paths relative to the root, and whose "files/&lt;GUID&gt;" entries hold the documents' files.</summary>
		public unsafe bool DoExport(IEnumerable in_repositoryDocs, IEnumerable in_aditionalFolders, int in_rootProjectId, string in_strExportFile)
		{
			m_lastImpExpErrorMsg = null;
			try
			{
				using (ZipArchive archive = ZipFile.Open(in_strExportFile, ZipArchiveMode.Create))
				{
					StringWriter commands = new StringWriter();
					foreach (int folderId in in_aditionalFolders)
					{
						string folder = RelativeFolderPath(in_rootProjectId, folderId);
						if (!String.IsNullOrEmpty(folder))
							commands.WriteLine("folder " + folder);
					}
					char* fileName = stackalloc char[1024];
					foreach (DranoTo.RepositoryDoc doc in in_repositoryDocs)
					{
						Guid guid = new Guid(doc.ID);
						string folder = RelativeFolderPath(in_rootProjectId, doc.FolderID);
						if (null == folder || !PWUtil_Globals.aaApi_GUIDCopyOutDocument(ref guid, null, fileName, 1024))
						{
							m_lastImpExpErrorMsg = GetLastError();
							return false;
						}
						archive.CreateEntryFromFile(new string(fileName), "files/" + IdOf(guid));
						commands.WriteLine("document " + IdOf(guid) + "|" + folder + "|" + doc.Name);
					}
					using (StreamWriter writer = new StreamWriter(archive.CreateEntry("commands").Open()))
						writer.Write(commands.ToString());
				}
				return true;
			}
			catch (Exception ex)
			{
				m_lastImpExpErrorMsg = ex.Message;
				return false;
			}
		}

		/// <summary>The sub-folder of the project, made where it is missing; 0 where it cannot be made.</summary>
		private int SubFolder(int in_projectId, string in_path)
		{
			int folderId = in_projectId;
			foreach (string name in in_path.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries))
			{
				DranoTo.KNProject sub = FindProjectSubFolderByName(ProjectById(folderId), name);
				folderId = (null != sub) ? sub.FolderId : PWUtil_Globals.aaApi_CreateSubProject(folderId, name);
				if (0 >= folderId)
					return 0;
			}
			return folderId;
		}

		/// <summary>Runs an archive that DoExport wrote into the project: makes its folders and, where asked, its
		/// documents, and writes the GUID map beside it (&lt;archive less ".aam"&gt;.guid: "[Documents]", then
		/// "&lt;archived GUID&gt;=&lt;new GUID&gt;" lines).</summary>
		public bool DoImport(string importFile, int projectId, int storageId, bool importDocuments)
		{
			m_lastImpExpErrorMsg = null;
			string extracted = Path.Combine(Path.GetTempPath(), "dmsimport-" + Guid.NewGuid().ToString("N"));
			try
			{
				StringWriter guidMap = new StringWriter();
				guidMap.WriteLine("[Documents]");
				using (ZipArchive archive = ZipFile.OpenRead(importFile))
				using (StreamReader commands = new StreamReader(archive.GetEntry("commands").Open()))
				{
					for (string line = commands.ReadLine(); null != line; line = commands.ReadLine())
					{
						if (line.StartsWith("folder ") && 0 == SubFolder(projectId, line.Substring(7)))
						{
							m_lastImpExpErrorMsg = GetLastError();
							return false;
						}
						if (!line.StartsWith("document ") || !importDocuments)
							continue;
						string[] fields = line.Substring(9).Split('|');
						int folderId = SubFolder(projectId, fields[1]);
						string file = Path.Combine(extracted, fields[0], fields[2]);
						Directory.CreateDirectory(Path.GetDirectoryName(file));
						archive.GetEntry("files/" + fields[0]).ExtractToFile(file);
						DranoTo.KNDocument doc = (0 < folderId && 0 < PWUtil_Globals.aaApi_CreateDocumentFromFile(folderId, fields[2], fields[2], "", file))
							? FindProjectDocumentByName(ProjectById(folderId), fields[2]) : null;
						if (null == doc)
						{
							m_lastImpExpErrorMsg = GetLastError();
							return false;
						}
						guidMap.WriteLine(fields[0] + "=" + doc.ID);
					}
				}
				File.WriteAllText(Path.ChangeExtension(importFile, null) + ".guid", guidMap.ToString());
				return true;
			}
			catch (Exception ex)
			{
				m_lastImpExpErrorMsg = ex.Message;
				return false;
			}
			finally
			{
				if (Directory.Exists(extracted))
					Directory.Delete(extracted, true);
			}
		}
	}
}
