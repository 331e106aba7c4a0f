/*
 * Wraps the ProjectWise native API for the deliverables storage layer. It lists applications and
 * departments, creates subfolders, locks imported documents and reads find-document results.
 * ProjectWiseDocumentStorage turns a native find result into a ProjectWiseFindDocumentsResult and
 * records each document's Guid against its project and document id pair in m_documentGuidToId.
 * LockDocuments later resolves incoming import files through that same dictionary, so a document
 * must first appear in a find result before it can be locked. ProjectWiseFindDocumentsResult owns
 * the native result buffer until it is disposed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

using Microsoft.Extensions.Logging;

using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Exceptions;

namespace Bentley.Deliverables.Storage
{
	/// <summary>
	/// Pairs a ProjectWise project id with a document id; equality and hashing use both fields, so
	/// the pair can serve as a set element or dictionary value.
	/// </summary>
	public struct AADocItem
	{
		internal AADocItem(int projectId, int documentId)
		{
			m_projectId = projectId;
			m_documentId = documentId;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override bool Equals(object obj)
		{
			if (null == obj)
			{
				return false;
			}
			AADocItem documentItem;
			try
			{
				// Unboxing throws InvalidCastException for any object that is not a boxed
				// AADocItem, and that exception becomes a false result.
				documentItem = (AADocItem) obj;
			}
			catch (InvalidCastException)
			{
				return false;
			}
			return ((this.m_projectId == documentItem.m_projectId) && (this.m_documentId == documentItem.m_documentId));
		}

		public override int GetHashCode()
		{
			// Multiplying the project id keeps pairs with swapped ids from hashing alike; for
			// project 1 and document 2 the hash is 397 ^ 2 = 399.
			return this.m_projectId * 397 ^ this.m_documentId;
		}

		internal int m_projectId;
		internal int m_documentId;
	}

	public class VersionIdCollector
	:
	Common.IRelationCollector
	{
		public VersionIdCollector()
		{
			this.sourceDocuments = new HashSet<AADocItem>();
			this.targetDocuments = new HashSet<AADocItem>();
		}

		/// <summary>
		/// Source and target document pairs; the HashSet drops duplicates through AADocItem's
		/// Equals and GetHashCode.
		/// </summary>
		internal HashSet<AADocItem> sourceDocuments;
		internal HashSet<AADocItem> targetDocuments;
	}

	/// <summary>
	/// Per-column settings, grouped by column name and table id in m_columnDefsByTableId.
	/// </summary>
	internal class ColDef
	{
		public ColDef()
		{
		}

		public int Id;
		public ISqlType Type;
		public bool Required;
		public bool IsDate;
		public bool IsDocumentCodePart;
	}

	public partial class ProjectWiseDocumentStorage
		: ExceptionHandlerImpl
		, Common.IDocumentStorage
	{
		public virtual unsafe NamedResource[] GetApplications()
		{
			// The getters in the loop read rows by index from the selection made here; a count of
			// zero yields an empty array.
			var getCount = NativeMethods.aaApi_SelectAllApplications();
			NamedResource[] namedResources = new NamedResource[getCount];
			for (int i=0; i<getCount; ++i)
			{
				var namedResource = new NamedResource((Common.Exceptions.IExceptionHandler) this, NativeMethods.aaApi_GetApplicationId(i), new string(NativeMethods.aaApi_GetApplicationStringProperty((int) ApplicationProperty.Description, i)), null);
				namedResources[i] = namedResource;
			}
			return namedResources;
		}

		public virtual unsafe NamedResource[] GetDepartments()
		{
			// Same pattern as GetApplications, with the department name and symbol as the two
			// strings.
			var getCount = NativeMethods.aaApi_SelectAllDepartments();
			NamedResource[] namedResources = new NamedResource[getCount];
			for (int i=0; i<getCount; ++i)
			{
				var namedResource = new NamedResource((Common.Exceptions.IExceptionHandler) this, NativeMethods.aaApi_GetDepartmentId(i), new string(NativeMethods.aaApi_GetDepartmentStringProperty((int) DepartmentProperty.Name, i)), new string(NativeMethods.aaApi_GetDepartmentStringProperty((int) DepartmentProperty.Symbol, i)));
				namedResources[i] = namedResource;
			}
			return namedResources;
		}

		public virtual int CreateSubfolder(int parentId, string name)
		{
			return ProjectWiseFolder.EnsureFolder(parentId, name);
		}

		public virtual Common.IRelationCollector CreateRelationCollector()
		{
			return new VersionIdCollector();
		}

		/// <summary>
		/// Nothing to release, because the collector holds only managed sets.
		/// </summary>
		public virtual void DestroyRelationCollector(Common.IRelationCollector collector)
		{
		}

		public virtual unsafe void LockDocuments(IImportSource importSource, IList<IImportFileInfo> docs)
		{
			if ((null == docs) || (docs.Count == 0))
			{
				return;
			}
			// If the user lacks lock permission, one permission message is shown and no document
			// is touched.
			if (0 == NativeMethods.aaApi_GetUserNumericSetting((int) UserSetting.CanLockDocuments))
			{
				importSource.ShowErrorMessageById(ImportErrorMessage.INSUFFICIENT_PERMISSIONS);
				return;
			}
			bool checkLock = false;
			using (IEnumerator<IImportFileInfo> enumerator = docs.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IImportFileInfo documentFile = enumerator.Current;
					Guid guidFromExternalId = documentFile.GetExternalId();
					// Ids come from m_documentGuidToId, which only CacheDocumentId fills while
					// find results are read; a file never seen in a find result counts as a
					// failure.
					if (!m_documentGuidToId.ContainsKey(guidFromExternalId))
					{
						checkLock = true;
					}
					else
					{
						AADocItem documentItem = m_documentGuidToId[documentFile.GetExternalId()];
						// A zero return means the call failed; the two listed error ids are not
						// treated as failures, but any other error id is.
						if (0 == NativeMethods.aaApi_SetDocumentFinalStatus(documentItem.m_projectId, documentItem.m_documentId, 1, 0))
						{
							int lastError = NativeMethods.aaApi_GetLastErrorId();
							if (lastError != 58085 && lastError != 58262)
							{
								checkLock = true;
							}
						}
					}
				}
			}
			// Failures do not stop the loop, so every document is attempted first, and then a
			// single generic error is shown however many failed.
			if (checkLock)
			{
				importSource.ShowErrorMessageById(ImportErrorMessage.UNKNOWN_ERROR);
				return;
			}
		}

		/// <summary>
		/// Gets the table id and environment id if the environment is found
		/// </summary>
		/// <returns>Returns false if the project has no environment</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		internal virtual bool GetEnvironmentDefinition(int projectId, ref int environmentId, ref int tableId, ref bool createSheet)
		{
			// environmentId is written even when false is returned, while tableId and createSheet
			// are set only on success.
			int environmentIdFromProject = this.m_api.GetProjectEnvironmentId(projectId);
			environmentId = environmentIdFromProject;
			if (environmentIdFromProject <= 0)
			{
				return false;
			}
			EnvironmentInfo environmentInfo = this.m_api.SelectEnvironment(environmentIdFromProject);
			tableId = environmentInfo.TableId;
			createSheet = environmentInfo.CreateAttributes;
			return true;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		protected bool DoesRequireValidEnvironment(Dictionary<string, string> attributeMap, HashSet<string> recognizedAttributes)
		{
			if (!m_requireValidEnvironment)
			{
				return false;
			}
			// Compares counts only: with 5 mapped attributes and 3 recognized, it returns true,
			// without checking which names are unrecognized.
			return (attributeMap.Count > recognizedAttributes.Count);
		}

		private unsafe IStorageDocuments CreateProjectWiseFindDocumentsResult(FindDocumentsHeader* items, _ItemPropertyReference* columns, int columnsSize)
		{
			*((sbyte*) items) = 0;
			// The result object is built from the int that follows the header's first four bytes,
			// plus the caller's column list.
			ProjectWiseFindDocumentsResult findDocumentsResult = new ProjectWiseFindDocumentsResult(*(((int*) items) + 1), columns, columnsSize);
			uint count = findDocumentsResult.GetCount();
			for (uint i=0; i<count; ++i)
			{
				Guid primaryDocumentId;
				AADocItem primaryITEM;
				var internalId = findDocumentsResult.GetDocumentInternalId(i);
				var documentGuid = findDocumentsResult.GetDocumentId(i);
				// Maps each row's own Guid to its project and document ids so that LockDocuments
				// can find the row later.
				CacheDocumentId(documentGuid, internalId);
				primaryDocumentId = findDocumentsResult.GetPrimaryDocumentId(i);
				// A row with a primary document also maps the primary Guid to the row's original
				// document id, under the same project id.
				if (!(Guid.Empty == primaryDocumentId))
				{
					primaryITEM = findDocumentsResult.GetDocumentOriginalId(i);
					CacheDocumentId(primaryDocumentId, primaryITEM);
				}
			}
			return findDocumentsResult;
		}

		private void CacheDocumentId(Guid documentGuid, AADocItem item)
		{
			if (null == m_documentGuidToId)
			{
				m_documentGuidToId = new Dictionary<Guid, AADocItem>();
			}
			// Indexer assignment overwrites, so a Guid seen again keeps the latest pair.
			m_documentGuidToId[documentGuid] = item;
		}

		private string m_versionColumnLabel;

		/// <summary>
		/// Dictionary of column definitions for a specific table id
		/// The dictionary contains the column name and the column definition
		/// </summary>
		private Dictionary<int, Dictionary<string, ColDef>> m_columnDefsByTableId;

		/// <summary>
		/// Flag determining whether an import to a ProjectWise project requires that the projects have
		/// valid environments.
		/// </summary>
		private bool m_requireValidEnvironment;

		/// <summary>
		/// Determines whether attributes are always set for the document, and if so what value should be used
		/// when no value is otherwise specified
		/// </summary>
		private bool m_forceEnvironmentAttributes;

		private Dictionary<string, int> m_applicationNameToId;

		/// <summary>
		/// mapping from department name to id
		/// </summary>
		private Dictionary<string, int> m_departmentNameToId;

		/// <summary>
		/// Max length of a document version
		/// </summary>
		private ushort m_maxVersionLength;

		/// <summary>
		/// Document internal ids of imported documents
		/// </summary>
		private Dictionary<Guid, AADocItem> m_documentGuidToId;

		/// <summary>
		/// Encapsulates all the actions on various ProjectWise object such as databases, projects, documents
		/// </summary>
		private IProjectWiseStorage m_api;

		private Dictionary<Guid, ProjectWiseGetVersionsResult> m_cachedVersionsInfo;
	}

	public partial class ProjectWiseFindDocumentsResult
	:
	IStorageDocuments
	,
	IDisposable
	{
		public virtual unsafe uint GetCount()
		{
			// The count is the first int of the native result buffer.
			return (uint) (*((int*) this.m_items));
		}

		public virtual string GetDocumentName(uint index)
		{
			return GetProperty(index, (uint) ProjectWiseDocumentProperty.Name);
		}

		public virtual string GetDocumentFileName(uint index)
		{
			return GetProperty(index, (uint) ProjectWiseDocumentProperty.FileName);
		}

		public virtual Guid GetDocumentId(uint index)
		{
			return GetGuidProperty(index, 47);
		}

		public virtual Guid GetPrimaryDocumentId(uint index)
		{
			return GetGuidProperty(index, 49);
		}

		public virtual string GetVersionLabel(uint index)
		{
			return GetProperty(index, 23);
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public virtual bool IsSatelliteMaster(uint index)
		{
			// Satellite and lock queries are not available on this result type and always throw.
			throw new ArgumentException("Method IsSatelliteMaster is not supported");
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public virtual bool IsSatelliteChild(uint index)
		{
			throw new ArgumentException("Method IsSatelliteChild is not supported");
		}

		public virtual DocumentLockedStatus GetLockedStatus(uint index)
		{
			throw new ArgumentException("Method GetLockedStatus is not supported");
		}

		internal AADocItem GetDocumentInternalId(uint index)
		{
			AADocItem docItem;
			// The document id comes from property 1 and the project id from property 29;
			// GetDocumentOriginalId differs only by taking the document id from property 18.
			int longProperty = GetLongProperty(index, 1);
			docItem.m_projectId = GetLongProperty(index, 29);
			docItem.m_documentId = longProperty;
			return docItem;
		}

		internal AADocItem GetDocumentOriginalId(uint index)
		{
			AADocItem docItem;
			int longProperty = GetLongProperty(index, 18);
			docItem.m_projectId = GetLongProperty(index, 29);
			docItem.m_documentId = longProperty;
			return docItem;
		}

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				this.OnDispose();
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private unsafe void OnDispose()
		{
			// Releases the native result buffer this object owns; the getters read from it, so
			// they are valid only before disposal.
			NativeMethods.delete((void*) m_items, 12u);
		}

		/// <summary>
		/// Find document data
		/// </summary>
		private unsafe _FINDDOC_RESULTS* m_items;

		private Dictionary<uint, uint> m_propertyToIndex;
	}
}
