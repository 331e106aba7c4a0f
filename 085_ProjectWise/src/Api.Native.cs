/*
 * Wraps DMS client calls behind the sign-in, id, project, document, reference, model, audit-trail
 * and buffer members of the API classes. Most members pin their managed strings and arrays with
 * fixed and copy GUIDs into locals so their addresses can be passed. They then make one native
 * call inside an ActiveDatasourceSwitch on the owning datasource's handle, and a zero return
 * becomes a PwException. Optional arguments become mask bits in an AADMSPROJGUIDTITEM or
 * AADOC_PARAM, so only supplied values are flagged to the client. Document move, file change and
 * new version chain a second step through Modify or the audit trail, and that step opens its own
 * switch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static ProjectWise.NativeMethods;

// The API members whose bodies were native in the original (mixed-mode) assembly and are missing from the
// decompiled files: written from their names, their callers and the DMS client functions that Module1 declares.
namespace ProjectWise
{
    public static partial class Error
    {
        /// <summary>
        /// A null message or detail pins to a null pointer, so the client receives null rather than
        /// a string pointer.
        /// </summary>
        public static unsafe void SetLast(ErrorCode code, string message, string detail)
        {
            fixed (char* m = message, d = detail)
            {
                aaApi_SetLastError((int)code, m, d);
            }
        }
    }

    public partial class Datasource
    {
        /// <summary>Signs in to a datasource; the session becomes this object's (and the active) datasource.</summary>
        public unsafe void Login(string datasource, string user, string passwordOrToken, string schema)
        {
            // The schema, where given, is appended after a colon: datasource "srv" with schema
            // "db" signs in to "srv:db", while a null or empty schema keeps "srv".
            string name = string.IsNullOrEmpty(schema) ? datasource : datasource + ":" + schema;
            fixed (char* u = user, p = passwordOrToken, n = name)
            {
                // A zero result throws before the handle is read, so a failed sign-in leaves
                // _Handle and IsOwner as they were.
                if (0 == aaApi_Login(0, u, p, n, null))
                {
                    throw new PwException();
                }
            }
            // The handle is read back as the active datasource only after a successful sign-in,
            // and IsOwner is set to true for this object.
            _Handle = aaApi_GetActiveDatasource();
            IsOwner = true;
        }

        /// <summary>Signs in as administrator to the datasource with the given id.</summary>
        public unsafe void AdminLogin(int datasourceId, string user, string password)
        {
            fixed (char* u = user, p = password)
            {
                // Same sequence as Login, but by datasource id: a failure throws before _Handle is
                // replaced.
                if (0 == aaApi_AdminLogin(datasourceId, u, p, null))
                {
                    throw new PwException();
                }
            }
            _Handle = aaApi_GetActiveDatasource();
            IsOwner = true;
        }
    }

    public sealed partial class DocumentId
    {
        /// <summary>
        /// Maps document GUIDs to DocItem ids, one output slot per input in the same order; an
        /// empty array returns at once without switching datasource or calling the client.
        /// </summary>
        internal static unsafe DocItem[] IdsFromGuids(Datasource ds, Guid[] guids)
        {
            DocItem[] items = new DocItem[guids.Length];
            if (guids.Length == 0)
            {
                return items;
            }
            // Both arrays are pinned so the client writes the ids straight into items; the pins
            // end before the switch is disposed.
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (Guid* g = guids)
            fixed (DocItem* i = items)
            {
                if (0 == aaApi_GetDocumentIdsByGUIDs(guids.Length, g, i))
                {
                    throw new PwException();
                }
            }
            return items;
        }

        /// <summary>
        /// The reverse mapping from DocItem ids to GUIDs, also positional and with the same early
        /// return for an empty array.
        /// </summary>
        internal static unsafe Guid[] GuidsFromIds(Datasource ds, DocItem[] ids)
        {
            Guid[] guids = new Guid[ids.Length];
            if (ids.Length == 0)
            {
                return guids;
            }
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (Guid* g = guids)
            fixed (DocItem* i = ids)
            {
                if (0 == aaApi_GetDocumentGUIDsByIds(ids.Length, i, g))
                {
                    throw new PwException();
                }
            }
            return guids;
        }
    }

    public sealed partial class ProjectId
    {
        /// <summary>
        /// Project GUIDs to integer project ids, positional, with empty input returning an empty
        /// array without a native call.
        /// </summary>
        internal static unsafe int[] IdsFromGuids(Datasource ds, Guid[] guids)
        {
            int[] ids = new int[guids.Length];
            if (guids.Length == 0)
            {
                return ids;
            }
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (Guid* g = guids)
            fixed (int* i = ids)
            {
                if (0 == aaApi_GetProjectIdsByGUIDs(guids.Length, g, i))
                {
                    throw new PwException();
                }
            }
            return ids;
        }

        /// <summary>
        /// Only the ProjectId field of each DocItem is used: items with project ids 7 and 9 become
        /// the int array {7, 9}, whose GUIDs come back in that order. DmsSelect below relies on
        /// this by wrapping a single project id in a DocItem.
        /// </summary>
        internal static unsafe Guid[] GuidsFromIds(Datasource ds, DocItem[] items)
        {
            int[] ids = items.Select(i => i.ProjectId).ToArray();
            Guid[] guids = new Guid[ids.Length];
            if (ids.Length == 0)
            {
                return guids;
            }
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (Guid* g = guids)
            fixed (int* i = ids)
            {
                if (0 == aaApi_GetProjectGUIDsByIds(ids.Length, i, g))
                {
                    throw new PwException();
                }
            }
            return guids;
        }
    }

    public partial class Projects
    {
        /// <summary>Creates a project (a folder) and returns its id.</summary>
        public unsafe ProjectId Create(Project.Type type, int storageid, string name, ProjectId parent, string description,
            int? envId, Guid? id, int? workflowId, Project.ManagerType? managerType, int? managerId)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* n = name, d = description)
            {
                AADMSPROJGUIDTITEM item = new AADMSPROJGUIDTITEM();
                // Name, type and storage are always flagged, even when name is null and lptstrName
                // is a null pointer. Each optional argument below adds its bit only when supplied:
                // a description plus envId 5 gives 0x1|0x10|0x4|0x2|0x40 = 0x57.
                item.ulFlags = PROJ_PROP_NAME | PROJ_PROP_TYPE | PROJ_PROP_STORAGE;
                item.lptstrName = n;
                item.lTypeId = (int)type;
                item.lStorageId = storageid;
                if (null != description) { item.ulFlags |= PROJ_PROP_DESC; item.lptstrDesc = d; }
                // The parent is sent by its GUID; a null parent leaves the bit clear and
                // guidParent empty.
                if (null != parent) { item.ulFlags |= PROJ_PROP_PARENT; item.guidParent = parent.PersistentId; }
                if (envId.HasValue) { item.ulFlags |= PROJ_PROP_ENV; item.lEnvironmentId = envId.Value; }
                // A supplied id is sent under PROJ_PROP_GUID; in every case the returned id is
                // read from created, not from item.
                if (id.HasValue) { item.ulFlags |= PROJ_PROP_GUID; item.guidProject = id.Value; }
                if (workflowId.HasValue) { item.ulFlags |= PROJ_PROP_WORKFLOW; item.lWorkflowId = workflowId.Value; }
                if (managerType.HasValue) { item.ulFlags |= PROJ_PROP_MGRTYPE; item.lManagerType = (int)managerType.Value; }
                if (managerId.HasValue) { item.ulFlags |= PROJ_PROP_MANAGER; item.lManagerId = managerId.Value; }
                Guid created, property;
                // The second output GUID is not used after the call; only created becomes the
                // returned ProjectId.
                if (0 == aaApi_GUIDCreateProject2(&item, &created, &property))
                {
                    throw new PwException();
                }
                return new ProjectId(created);
            }
        }

        /// <summary>Changes a project's name, description or environment; null leaves a value as it is.</summary>
        public unsafe void Modify(ProjectId project, string name, string description, int? envId)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* n = name, d = description)
            {
                AADMSPROJGUIDTITEM item = new AADMSPROJGUIDTITEM();
                item.guidProject = project.PersistentId;
                // PROJ_PROP_GUID is always set because the GUID selects the project to change.
                // Renaming only gives 0x100|0x1 = 0x101, and with all three arguments null only
                // the GUID bit is sent.
                item.ulFlags = PROJ_PROP_GUID;
                if (null != name) { item.ulFlags |= PROJ_PROP_NAME; item.lptstrName = n; }
                if (null != description) { item.ulFlags |= PROJ_PROP_DESC; item.lptstrDesc = d; }
                if (envId.HasValue) { item.ulFlags |= PROJ_PROP_ENV; item.lEnvironmentId = envId.Value; }
                if (0 == aaApi_GUIDModifyProject2(&item))
                {
                    throw new PwException();
                }
            }
        }

        /// <summary>The GUID of the connected (cloud) project a project is associated with, or null.</summary>
        public unsafe Guid? GetConnectAssociation(ProjectId projectId, Project.Properties properties)
        {
            // Known properties of a project that is not connected return null with no native call;
            // a null properties argument always goes on to the client.
            if (null != properties && !properties.IsConnected)
            {
                return null;
            }
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                Guid project = projectId.PersistentId;
                Guid property = ConnectAssociationProperty;
                // The selection is keyed by project GUID, property GUID and property id; a zero or
                // negative count yields null.
                int count = aaApi_SelectProjectProperty(&project, &property, ConnectAssociationPropertyId);
                if (count <= 0)
                {
                    return null;
                }
                Guid value;
                // Row 0 is read as a string, and text that does not parse as a GUID also yields
                // null rather than throwing.
                return Guid.TryParse(new string(aaApi_GetProjectPropertyStringProperty(0, 0)), out value) ? value : (Guid?)null;
            }
        }

        /// <summary>The project property that holds the connected project's GUID: the one the deliverables library (104)
        /// reads as the project's CONNECT key (class, property 4).</summary>
        internal static readonly Guid ConnectAssociationProperty = new Guid("dd2c0aef-4df8-4a4a-a576-8cca385ad3e0");
        /// <summary>
        /// Passed with ConnectAssociationProperty to aaApi_SelectProjectProperty to pick the single
        /// property read above.
        /// </summary>
        internal const int ConnectAssociationPropertyId = 4;
    }

    public partial class Documents
    {
        /// <summary>
        /// Fetches a document's file into fetchDir, where null or empty is passed as a null
        /// pointer, and returns the path the client reports. With a null locations list the fetch
        /// goes by GUID; otherwise it goes by the document's full moniker string, and the returned
        /// check-out locations are appended to locations.
        /// </summary>
        private unsafe string DownloadInternal(DocumentId doc, List<CheckOutLocation.Properties> locations, FetchFlags flags,
            string fetchDir, object operationContext)
        {
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            fixed (char* dir = string.IsNullOrEmpty(fetchDir) ? null : fetchDir)
            {
                Guid guid = doc.PersistentId;
                // Both outputs start null so the checks below can tell whether the client filled
                // them.
                void* result = null;
                void* checkList = null;
                int fetched;
                if (null == locations)
                {
                    fetched = aaApi_GUIDFetchDocumentFromServerExt(0, &guid, (int)flags, dir, null, 0, &result);
                }
                else
                {
                    // fetched by its full name, the client hands back where the copy went: its check-out location set
                    string name = Moniker.ToStrings(Moniker.CreateFrom(Datasource, new[] { doc }), Moniker.ResourceType.Document,
                        Moniker.ConversionFlags.Default)[0];
                    fixed (char* fullName = name)
                    {
                        // Only this form fills checkList; on the GUID path it stays null, so
                        // locations, which is null there, is never touched.
                        fetched = aaApi_FetchDocumentFromServerExt3(0, (int)flags, 0, 0, fullName, dir, null, 0, &result, &checkList);
                    }
                }
                // A zero result throws before any output is read.
                if (0 == fetched)
                {
                    throw new PwException();
                }
                try
                {
                    // Rows are read in index order, each appended after whatever locations already
                    // held.
                    if (null != checkList)
                    {
                        var set = new CheckOutLocation.Buffer(checkList);
                        for (uint i = 0; i < set.Length; ++i)
                        {
                            locations.Add(new CheckOutLocation.Properties(Datasource, set, i));
                        }
                    }
                    // The result path is copied into a managed string before the finally block
                    // frees the native memory; a null result returns null.
                    return null == result ? null : new string((char*)result);
                }
                finally
                {
                    // aaApi_Free also runs when reading the check-out set throws, so result is
                    // released on every path that gets past the fetch check.
                    if (null != result)
                    {
                        aaApi_Free(result);
                    }
                }
            }
        }

        /// <summary>
        /// Moves or renames a document, then, if docDesc is given, sets the description on the
        /// resulting document.
        /// </summary>
        private unsafe void MoveRename(DocumentId sourceDoc, ProjectId targetProj, DocumentId targetDoc, string workDir,
            string docFileName, string docName, string docDesc, CopyFlags flags)
        {
            Guid moved;
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            fixed (char* fileName = docFileName, name = docName, dir = workDir)
            {
                Guid source = sourceDoc.PersistentId;
                // A null targetProj is sent as a null folder pointer; a null targetDoc sends
                // Guid.Empty in moved.
                Guid folder = null != targetProj ? targetProj.PersistentId : Guid.Empty;
                moved = null != targetDoc ? targetDoc.PersistentId : Guid.Empty;
                // moved is passed by address and read back afterwards as the resulting document's
                // GUID, which is why it is declared outside the switch block.
                if (0 == aaApi_GUIDMoveDocument2(&source, null != targetProj ? &folder : null, &moved,
                        name, null, fileName, dir, (uint)flags))
                {
                    throw new PwException();
                }
            }
            if (null != docDesc)
            {
                // The description change is a separate call with its own switch; if it fails, the
                // move has already taken effect.
                Modify(new DocumentId(moved), null, docDesc, null, null, null, null, null, null, null, null, null, null);
            }
        }

        /// <summary>Creates a document in a project from a local file (or empty) and returns its id.</summary>
        public unsafe DocumentId Create(ProjectId project, string docName, string sourcePath, string fileName, string description,
            int storageId, Document.FileType fileType, Document.ItemType iType, CreationFlag flags, Guid? assignGuid, int applicationId)
        {
            // When fileName is null the document name doubles as the file name: docName "Plan"
            // with no file name gives the file name "Plan".
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            fixed (char* source = sourcePath, name = docName, desc = description, file = fileName ?? docName)
            {
                // A null assignGuid sends Guid.Empty; whatever GUID is in doc after the call
                // becomes the new DocumentId.
                Guid doc = assignGuid ?? Guid.Empty;
                Guid proj = project.PersistentId;
                // dsoId only receives an output that is not used afterwards.
                int dsoId = 0;
                if (0 == aaApi_GUIDCreateDocument(&doc, &proj, storageId, (int)fileType, (int)iType, applicationId, 0, 0,
                        source, null, name, desc, file, 1, 0, null, 0, &dsoId))
                {
                    throw new PwException();
                }
                return new DocumentId(doc);
            }
        }

        /// <summary>Replaces the file of a document's version (under a new file name where one is given).</summary>
        public unsafe void ChangeFile(DocumentId doc, string filePath, string fileName)
        {
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            fixed (char* path = filePath)
            {
                Guid guid = doc.PersistentId;
                if (0 == aaApi_GUIDChangeDocumentFile(&guid, path))
                {
                    throw new PwException();
                }
            }
            // The new file name is applied afterwards through Modify, so a failing rename leaves
            // the file already replaced.
            if (null != fileName)
            {
                Modify(doc, null, null, fileName, null, null, null, null, null, null, null, null, null);
            }
        }

        /// <summary>Marks the document's version changed: a new version; returns the new version's GUID.</summary>
        public unsafe Guid NewVersion(DocumentId doc, string comment, NewVersionCreationRule flags, string version)
        {
            // created is declared outside the switch because the version label and comment below
            // use it after the switch is disposed.
            Guid created;
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            {
                Guid guid = doc.PersistentId;
                if (0 == aaApi_GUIDNewDocumentVersion((uint)flags, &guid, null, null, &created))
                {
                    throw new PwException();
                }
            }
            if (null != version)
            {
                // Only the version field is set, and it goes on the new version's GUID, not on
                // doc.
                Modify(new DocumentId(created), null, null, null, null, null, null, null, null, null, null, version, null);
            }
            // The comment is recorded after the version label, so a failure here leaves the new
            // version and its label in place.
            if (null != comment)
            {
                // the comment on the version's changes: an entry of the new version's audit trail
                Datasource.AuditTrail.CreateAuditTrailRecord(Audit.AuditTrailType.Document, created, Audit.AuditTrailActions.DOC_VERSION,
                    comment, 0, 0, null, null);
            }
            return created;
        }

        /// <summary>Modifies the meta data of a document; null leaves a value as it is.</summary>
        public unsafe void Modify(DocumentId doc, string name, string description, string fileName, Document.FileType? fileType,
            Document.ItemType? itemType, int? applicationId, int? departmentId, int? workspaceProfileId, string mimeType,
            string revision, string version, bool? isShareable)
        {
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            fixed (char* n = name, d = description, f = fileName, m = mimeType, r = revision, v = version)
            {
                // The mask starts at 0, and each supplied argument adds its bit and value. A
                // description plus isShareable false gives ulMask 0x2|0x800 = 0x802 with
                // bIsShareable 0; with every argument null the call is still made with mask 0.
                AADOC_PARAM p = new AADOC_PARAM();
                p.guidDocument = doc.PersistentId;
                if (null != name) { p.ulMask |= DOC_PARAM_NAME; p.lpctstrName = n; }
                if (null != description) { p.ulMask |= DOC_PARAM_DESC; p.lpctstrDesc = d; }
                if (null != fileName) { p.ulMask |= DOC_PARAM_FILENAME; p.lpctstrFileName = f; }
                if (null != mimeType) { p.ulMask |= DOC_PARAM_MIMETYPE; p.lpctstrMimeType = m; }
                if (null != revision) { p.ulMask |= DOC_PARAM_REVISION; p.lpctstrRevision = r; }
                if (null != version) { p.ulMask |= DOC_PARAM_VERSION; p.lpctstrVersion = v; }
                if (fileType.HasValue) { p.ulMask |= DOC_PARAM_FILETYPE; p.lFileType = (int)fileType.Value; }
                if (itemType.HasValue) { p.ulMask |= DOC_PARAM_ITEMTYPE; p.lItemType = (int)itemType.Value; }
                if (applicationId.HasValue) { p.ulMask |= DOC_PARAM_APPLICATION; p.lApplicationId = applicationId.Value; }
                if (departmentId.HasValue) { p.ulMask |= DOC_PARAM_DEPARTMENT; p.lDepartmentId = departmentId.Value; }
                if (workspaceProfileId.HasValue) { p.ulMask |= DOC_PARAM_WSPACEPROFILE; p.lWorkspaceProfileId = workspaceProfileId.Value; }
                // The bool is sent as 1 or 0 because the native field is an int.
                if (isShareable.HasValue) { p.ulMask |= DOC_PARAM_SHAREABLE; p.bIsShareable = isShareable.Value ? 1 : 0; }
                if (0 == aaApi_ModifyDocument2(&p))
                {
                    throw new PwException();
                }
            }
        }

        /// <summary>Deletes a document.</summary>
        public unsafe void Delete(DocumentId doc)
        {
            using (new ActiveDatasourceSwitch(Datasource.Handle))
            {
                Guid guid = doc.PersistentId;
                if (0 == aaApi_GUIDDeleteDocument(0, &guid))
                {
                    throw new PwException();
                }
            }
        }
    }

    public partial class References
    {
        /// <summary>The references of a master document (of one of its models, -1: all; of one element, 0: all).</summary>
        public unsafe Reference.Properties[] Select(DocumentId masterDocument, int masterModelId, ulong refElemId)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                Guid master = masterDocument.PersistentId;
                // The selection result is wrapped in a Reference.Buffer; props holds one
                // Properties per row in row order, so an empty selection gives an empty array.
                Reference.Buffer buf = new Reference.Buffer(
                    aaApi_SelectReferenceInformation2(refElemId, &master, masterModelId, null, 0, 0, 0, 0));
                Reference.Properties[] props = new Reference.Properties[buf.Length];
                for (uint i = 0; i < buf.Length; ++i)
                {
                    props[i] = new Reference.Properties(buf, i);
                }
                return props;
            }
        }
    }

    public partial class ReferenceModels
    {
        public unsafe ReferenceModel.Properties[] Select(DocumentId document, int modelId)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                Guid guid = document.PersistentId;
                // Same pattern for models: one Properties per buffer row of the selection for the
                // document GUID and modelId.
                ReferenceModel.Buffer buf = new ReferenceModel.Buffer(aaApi_SelectModelInformation(&guid, modelId));
                ReferenceModel.Properties[] props = new ReferenceModel.Properties[buf.Length];
                for (uint i = 0; i < buf.Length; ++i)
                {
                    props[i] = new ReferenceModel.Properties(buf, i);
                }
                return props;
            }
        }

        /// <summary>
        /// Removes the model information of one model of the document; a zero result throws.
        /// </summary>
        public unsafe void Delete(DocumentId doc, int modelId)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            {
                Guid guid = doc.PersistentId;
                if (0 == aaApi_DeleteModelInformation2(&guid, modelId))
                {
                    throw new PwException();
                }
            }
        }

        /// <summary>
        /// A null name or desc becomes a null pointer, and the final flags argument is always 0.
        /// </summary>
        public unsafe void Modify(DocumentId doc, int modelId, string name, string desc)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* n = name, d = desc)
            {
                Guid guid = doc.PersistentId;
                if (0 == aaApi_ModifyModelInformation2(&guid, modelId, n, d, 0))
                {
                    throw new PwException();
                }
            }
        }
    }

    public partial class AuditTrail
    {
        /// <summary>
        /// objectGuid is a by-value parameter, so its own address is passed. A null guidParam sends
        /// a null pointer rather than Guid.Empty, while a supplied value is copied into additional
        /// to get an address.
        /// </summary>
        public unsafe void CreateAuditTrailRecord(Audit.AuditTrailType objectType, Guid objectGuid, int actionId, string comment,
            int param1, int param2, string stringParam, Guid? guidParam)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* c = comment, s = stringParam)
            {
                Guid additional = guidParam ?? Guid.Empty;
                if (0 == aaApi_CreateAuditTrailRecordByGUID((int)objectType, &objectGuid, actionId, c, param1, param2, s,
                        guidParam.HasValue ? &additional : null))
                {
                    throw new PwException();
                }
            }
        }
    }

    public partial class Users
    {
        /// <summary>A token to sign in as the user (the current one where null) without typing the password.</summary>
        internal static unsafe string IssueLoginToken(Datasource ds, string userName)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* u = userName)
            {
                // A null userName pins to a null pointer, the current-user case. A null token
                // throws; otherwise the characters are copied into a managed string.
                char* token = aaApi_GetUserPassword(u);
                if (null == token)
                {
                    throw new PwException();
                }
                return new string(token);
            }
        }
    }

    public partial class Buffer
    {
        /// <summary>
        /// These uint overloads forward by cast to the int ones; in an unchecked context an id
        /// above int.MaxValue wraps, e.g. 0x80000000 becomes int.MinValue.
        /// </summary>
        protected internal int GetNumericProperty(uint propertyId, uint index)
        {
            return GetNumericProperty((int)propertyId, index);
        }

        protected internal string GetStringProperty(uint propertyId, uint index)
        {
            return GetStringProperty((int)propertyId, index);
        }

        protected internal Guid GetGuidProperty(uint propertyId, uint index)
        {
            return GetGuidProperty((int)propertyId, index);
        }

        protected internal ulong GetUint64Property(uint propertyId, uint index)
        {
            return GetUint64Property((int)propertyId, index);
        }
    }
}

namespace ProjectWise.Document
{
    public sealed partial class Buffer
    {
        /// <summary>
        /// The base is built from the data buffer selected for the document's GUID; SelectByGuid
        /// takes the GUID as a parameter so its address can be taken in a static call before base
        /// construction.
        /// </summary>
        internal unsafe Buffer(DocumentId document) : base(SelectByGuid(document.PersistentId))
        {
        }

        private static unsafe void* SelectByGuid(Guid guid)
        {
            return NativeMethods.aaApi_GUIDSelectDocumentDataBuffer(&guid);
        }
    }
}

namespace ProjectWise.Project
{
    public sealed partial class Buffer
    {
        /// <summary>
        /// The GUID parameter is passed by address to select that project's data buffer.
        /// </summary>
        internal unsafe Buffer(Guid project) : base(aaApi_GUIDSelectProjectDataBuffer(&project))
        {
        }

        private static unsafe void* DmsSelect(Datasource ds, int parentProjId, string name, bool recursive)
        {
            // Parent id 0 means the top level and maps to Guid.Empty without a lookup. Any other
            // id is wrapped in a DocItem for ProjectId.GuidsFromIds, and the single result is
            // taken.
            Guid parent = 0 == parentProjId
                ? Guid.Empty
                : ProjectId.GuidsFromIds(ds, new DocItem[] { new DocItem { ProjectId = parentProjId } })[0];
            return DmsSelect(ds, parent, name, recursive);
        }

        /// <summary>The child projects of a parent (Guid.Empty: the top level), by name where one is given.</summary>
        private static unsafe void* DmsSelect(Datasource ds, Guid parentProjId, string name, bool recursive)
        {
            using (new ActiveDatasourceSwitch(ds.Handle))
            fixed (char* n = name)
            {
                AADMSPROJGUIDTITEM criteria = new AADMSPROJGUIDTITEM();
                // PROJ_PROP_PARENT is always set, so Guid.Empty as parent selects the top level.
                // Recursion adds 0x1000 (0x1200), and a name then adds PROJ_PROP_NAME (0x1201).
                criteria.ulFlags = PROJ_PROP_PARENT | (recursive ? PROJ_SELECT_RECURSIVE : 0);
                criteria.guidParent = parentProjId;
                if (null != name) { criteria.ulFlags |= PROJ_PROP_NAME; criteria.lptstrName = n; }
                // The parent GUID is also passed as the first argument, and the returned pointer
                // goes to the caller unwrapped.
                return aaApi_GUIDSelectProjectDataBufferByStruct(&parentProjId, &criteria);
            }
        }
    }
}
