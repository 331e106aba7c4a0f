/*
 * Extension helpers on Revit documents, views and parameter sets link a model to a project through
 * a text parameter named ZalteRenId on Project Information, and read that link back from an open
 * document or straight from a file on disk. SetAssociatedProject creates and fills the parameter
 * that GetAssociatedProject reads. GetProjectItem combines that value with path lookups in the
 * open project, and it may ask the user to re-associate the model or switch projects.
 * GetAttributes turns parameters into name/value strings, which AttributesToDmsDocument maps
 * through a folder's attribute mapping. Several members reach non-public Revit or framework
 * members by reflection and fall back to a default when those members are missing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using System.Xml;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectPlugin.ProjectEditors;
using ProjectPlugin.RevitServer;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Messages;
using ZalteRenPresentation.Mappings;
using SolriLia;
using View = Autodesk.Revit.DB.View;
using Point = Autodesk.Revit.DB.Point;
using System.Windows.Interop;

namespace ProjectPlugin.Utils
{
    public static class RevitUtils
    {
        /// <summary>
        /// Used as the shared parameter name when the link is created, matched exactly against
        /// Project Information parameter names, and looked up by local name inside project.xml by
        /// GetProjectId.
        /// </summary>
        public const string ZalteRenId = "ZalteRenId";
        /// <summary>
        /// Group name written into the throwaway shared parameter file that SetAssociatedProject
        /// creates.
        /// </summary>
        public const string GroupId = "DmsProject";

        public static Boolean IsA360Path(String documentPath)
        {
            return (documentPath.ToUpper().StartsWith("A360://") || documentPath.ToUpper().StartsWith("BIM 360://"));
        }

        /// <summary>
        /// Returns the string value of the first Project Information parameter whose definition
        /// name is exactly ZalteRenId. Returns null when there is no ProjectInfo or no such
        /// parameter, and SetAssociatedProject relies on that null to decide whether it must create
        /// the parameter.
        /// </summary>
        public static String GetAssociatedProject(this Document doc)
        {
            ProjectInfo projectInfo = doc.ProjectInformation;
            if (null == projectInfo) return null;

            foreach (Parameter p in projectInfo.Parameters)
            {
                if (null == p) continue;
                if (RevitUtils.ZalteRenId == p.Definition.Name) return p.AsString();
            }

            return null;
        }

        /// <summary>
        /// Calls the non-public instance method getMFCDoc by reflection, has the result fill a
        /// SerializationInfo through ISerializable, then reads that SerializationInfo's private
        /// m_data array and takes its first slot as the handle. IntPtr.Zero is returned when doc is
        /// null, the call yields null, the field is not found or the array is missing.
        /// </summary>
        public static IntPtr GetDocumentID(this Document doc)
        {
            if (doc == null)
                return IntPtr.Zero;

            var idData = doc.GetType().InvokeMember("getMFCDoc", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.InvokeMethod, null, doc, null);
            if (idData == null)
                return IntPtr.Zero;

            var si = new SerializationInfo(typeof(Pointer), new System.Runtime.Serialization.FormatterConverter());
            var context = new StreamingContext();

            // If the returned object is not ISerializable, iser is null and the next call throws
            // instead of returning IntPtr.Zero.
            ISerializable iser = idData as ISerializable;
            iser.GetObjectData(si, context);

            var fld = si.GetType().GetField("m_data", BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField);

            if (null == fld) return IntPtr.Zero;

            object[] dataArray = fld.GetValue(si) as object[];
            if (null == dataArray) return IntPtr.Zero;

            // The cast unboxes the first stored value and throws if it is not an IntPtr.
            return (IntPtr)dataArray[0];
        }

        /// <summary>
        /// Creates the ZalteRenId parameter when it is absent, then writes projectId into it in its
        /// own transaction. Returns false when there is no ProjectInfo, association is blocked, or
        /// either transaction fails. Returns true without writing anything when no matching
        /// parameter is found after binding.
        /// </summary>
        public static bool SetAssociatedProject(this Document doc, String projectId)
        {
            using (new ScopesLogger())
            {
                ProjectInfo projectInfo = doc.ProjectInformation;
                if (null == projectInfo) return false;

                // Passing true means a workset borrowed by another user is only logged as an
                // error, and no modal box is shown.
                if (!IsAssociateToProjectPossible(doc, true)) return false;

                if (null == doc.GetAssociatedProject())
                {
                    var revitApp = Application.Instance.UIApp.Application;
                    
                    // The application's shared parameter file is pointed at an empty temp file, so
                    // the new group and definition go to a throwaway file. The finally block
                    // restores the previous path and deletes the temp file.
                    var sharedParametersfilenameOld = revitApp.SharedParametersFilename;
                    var bindingsFile = Path.GetTempFileName();
                    revitApp.SharedParametersFilename = bindingsFile;

                    Transaction trans = new Transaction(doc, "create_id");

                    try
                    {
                        var categorySet = revitApp.Create.NewCategorySet();
                        // Binding only to the Project Information category means the instance
                        // parameter appears on the single ProjectInfo element.
                        categorySet.Insert(doc.Settings.Categories.get_Item(BuiltInCategory.OST_ProjectInformation));

                        DefinitionGroup definitionGroup = revitApp.OpenSharedParameterFile().Groups.Create(GroupId);
                        // Text type, with UserModifiable false so the value cannot be edited from
                        // the Revit UI.
                        var definitionProperties = new ExternalDefinitionCreationOptions(ZalteRenId, ParameterType.Text) { UserModifiable = false };
                        var orderDefinition = definitionGroup.Definitions.Create(definitionProperties);

                        // Only the binding insertion changes the document and needs the
                        // transaction. Creating the group and definition writes to the shared
                        // parameter file.
                        trans.Start();
                        doc.ParameterBindings.Insert(orderDefinition, revitApp.Create.NewInstanceBinding(categorySet), BuiltInParameterGroup.PG_DATA);
                        trans.Commit();
                    }
                    catch
                    {
                        trans.RollBack();
                        Ump.Provider.WriteError(LocalizedStrings.RevitUtils_SetAssociatedProject_Failed_to_associate_project, true);
                        return false;
                    }
                    finally
                    {
                        // Runs after a commit and also after the catch returns, so the caller's
                        // shared parameter file setting is restored in both cases.
                        revitApp.SharedParametersFilename = sharedParametersfilenameOld;
                        File.Delete(bindingsFile);
                    }
                }

                // Enumerates the parameters again after any binding, so a newly created ZalteRenId
                // parameter is found here. Only the first match is set.
                foreach (Parameter p in projectInfo.Parameters)
                {
                    if (null == p) continue;
                    if (RevitUtils.ZalteRenId == p.Definition.Name)
                    {
                        Transaction t = new Transaction(doc, "set_id");
                        try
                        {
                            t.Start();
                            p.Set(projectId);
                            t.Commit();
                        }
                        catch
                        {
                            t.RollBack();
                            Ump.Provider.WriteError(LocalizedStrings.RevitUtils_SetAssociatedProject_Failed_to_associate_project, true);
                            return false;
                        }

                        return true;
                    }
                }

                return true;
            }
        }

        /// <summary>
        /// Finds the UIView whose ViewId equals the active view's Id. Nothing happens when the
        /// active view has no open UIView.
        /// </summary>
        public static void RefreshActiveView2(this UIDocument uiDoc)
        {

            View view = uiDoc.ActiveView;
            UIView uiView = null;
            IList<UIView> uiViews = uiDoc.GetOpenUIViews();

            // Find the open ui view corresponding to the active view.
            foreach (UIView uv in uiViews)
            {
                if (uv.ViewId.Equals(view.Id))
                {
                    uiView = uv;
                    break;
                }
            }
            if (null != uiView)
            {
                // Get corners of view and zoom to them.
                // This has the effect of causing the view to be refreshed.
                IList<XYZ> zoomCorners = uiView.GetZoomCorners();
                // GetZoomCorners returns two opposite corners of the current zoom, so re-applying
                // them keeps the zoom unchanged.
                uiView.ZoomAndCenterRectangle(zoomCorners[0], zoomCorners[1]);
            }
        }

        /// <summary>
        /// Collects every non-template view except those whose type is missing or whose type name
        /// is exactly "Schedule" or "Drawing Sheet". The names are compared case-sensitively, so
        /// type names spelled any other way are kept.
        /// </summary>
        public static List<View> GetAllViews(this Document doc)
        {
            List<View> res = new List<View>();

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            FilteredElementIterator iterator = collector.OfClass(typeof(Autodesk.Revit.DB.View)).GetElementIterator();
            iterator.Reset();

            while (iterator.MoveNext())
            {
                View view = iterator.Current as View;
                if (null == view || view.IsTemplate) continue;

                ElementType viewType = doc.GetElement(view.GetTypeId()) as ElementType;
                if (null == viewType || viewType.Name.Equals("Schedule") || viewType.Name.Equals("Drawing Sheet")) continue;

                res.Add(view);
            }

            return res;
        }

        /// <summary>
        /// Maps each parameter's definition name to the parameter. Empty names are skipped, and
        /// when names repeat the first parameter enumerated wins.
        /// </summary>
        public static Dictionary<String, Parameter> GetParameters(this View v)
        {
            Dictionary<String, Parameter> res = new Dictionary<string, Parameter>();

            foreach (var p in v.Parameters)
            {
                var par = p as Parameter;
                if (String.IsNullOrEmpty(par.Definition.Name)) continue;
                if (res.ContainsKey(par.Definition.Name)) continue;
                res.Add(par.Definition.Name, par);
            }

            return res;
        }

        /// <summary>
        /// Takes AsString first and falls back to AsValueString. Writable parameters go straight
        /// into res, while read-only ones wait in resWithPropertiesOnly and are merged at the end,
        /// so a writable parameter always wins a name clash. For example, read-only "Mark"="A"
        /// followed by writable "Mark"="B" yields "B". With onlyWithValues false, parameters
        /// without a value are kept and may map to null.
        /// </summary>
        public static Dictionary<string, string> GetAttributes(this ParameterSet parameters, Boolean ignoreInvisible = false, Boolean onlyWithValues = true)
        {
            var res = new Dictionary<string, string>();
            var resWithPropertiesOnly = new Dictionary<string, string>();

            // A null set yields an empty dictionary, not null.
            if (null == parameters) return res;

            foreach (var p in parameters)
            {
                var param = p as Parameter;
                if (!param.HasValue && onlyWithValues) continue;
                if (String.IsNullOrEmpty(param.Definition.Name)) continue;

                if (ignoreInvisible)
                {
                    InternalDefinition def = param.Definition as InternalDefinition;
                    // Only InternalDefinition exposes Visible, so shared or external parameters
                    // are never filtered out by ignoreInvisible.
                    if (null != def && !def.Visible) continue;
                }

                var val = param.AsString();
                if (null == val)
                {
                    val = param.AsValueString();
                    if (null == val && onlyWithValues) continue;
                }

                if (param.IsReadOnly)
                {
                    if (resWithPropertiesOnly.ContainsKey(param.Definition.Name)) continue;
                    resWithPropertiesOnly.Add(param.Definition.Name, val);
                }
                else
                {
                    if (res.ContainsKey(param.Definition.Name)) continue;
                    res.Add(param.Definition.Name, val);
                }
            }

            foreach (var i in resWithPropertiesOnly)
            {
                if (!res.ContainsKey(i.Key)) res.Add(i.Key, i.Value);
            }

            return res;
        }

        public static bool AttributesToDmsDocument(this ParameterSet parameters, string publishDocOdmaid, ProjectFolder folder, List<DmsApi.Environment> environments)
        {
            using (new ScopesLogger())
            {
                // Keeps invisible parameters and only those that have a value, then delegates to
                // the dictionary overload.
                var attributes = GetAttributes(parameters, false, true);
                return AttributesToDmsDocument(attributes, publishDocOdmaid, folder, environments);
            }
        }

        /// <summary>
        /// Maps each attribute name through the folder's mapping to a DMS attribute definition in
        /// the folder's environment, converts the string value, and then writes the whole
        /// definition list to the document in one call. Returns false only when the mapping, the
        /// connection or login, or the environment is missing. Returns true even when the final
        /// write fails, after logging an error.
        /// </summary>
        public static bool AttributesToDmsDocument(this Dictionary<string, string> attributes, string publishDocOdmaid, ProjectFolder folder, List<DmsApi.Environment> environments)
        {
            using (new ScopesLogger())
            {

                if (null == folder.AttributeMapping) return false;

                ZalteRen.Mapping mapping = folder.AttributeMapping;
                if (null == mapping) return false;

                if (null == environments)
                {
                    // When the caller supplies no environments, they come from the connection for
                    // the folder, which is logged in first if needed.
                    var connection = (Dms.Provider as DmsApi.Interfaces.ISession).GetConnectionByFolder(folder.GetPwFolderOdmaid());
                    if (null == connection) return false;
                    if (!connection.IsLoggedIn && !connection.Login()) return false;

                    environments = connection.Environments;
                }

                var env = Dms.Provider.Environment.GetFolderEnvironment(folder.GetPwFolderOdmaid(), environments);
                if (null == env) return false;

                var attrDefs = Dms.Provider.Environment.GetAttributeDefinitions(env);
                // ToDictionary throws if two attribute definitions share a Name.
                var attrDefsDict = attrDefs.ToDictionary(a => a.Name);

                foreach (var item in attributes)
                {
                    string targetAttrName;
                    // Attributes without a mapping entry, or with an empty target name, are
                    // ignored.
                    if (!mapping.Map.TryGetValue(item.Key, out targetAttrName)) continue;
                    if (String.IsNullOrEmpty(targetAttrName)) continue;

                    DmsApi.EnvironmentAttribute dmsAttr;
                    if (!attrDefsDict.TryGetValue(targetAttrName, out dmsAttr)) continue;

                    var strVal = item.Value;
                    try
                    {
                        // Converts to the definition's declared type. For example, "12" with an
                        // Int32 type becomes 12, while "abc" throws, a warning is logged, and that
                        // definition keeps its current value.
                        dmsAttr.Value = Convert.ChangeType(strVal, dmsAttr.Type);
                    }
                    catch
                    {
                        Ump.Provider.WriteWarning(String.Format(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_setup_parameter_, item.Key), true);
                    }
                }

                // Sends every definition, including unmapped ones, with whatever values
                // GetAttributeDefinitions returned.
                if (!Dms.Provider.Environment.SetDocumentAttributes(env, publishDocOdmaid, attrDefs))
                {
                    Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                }

                return true;
            }
        }

        /// <summary>
        /// Searches by the central path for workshared documents. The lookup first matches by path
        /// in the Main folder, then falls back to matching Revit Server items by path or
        /// ProjectWise items by odmaid. Only then does the stored association decide whether to
        /// prompt for re-association or to open the associated project.
        /// </summary>
        public static ProjectItem GetProjectItem(this Document doc, bool suggestAssociateToCurrentProject = false, bool allowChangeProject = false, bool avoidModalMessages = false)
        {
            if (null == doc) return null;
            var documentToSearchinProject = doc.PathName;
            // changed to central path, if this is workshared document
            if (doc.IsWorkshared)
            {
                var centralPath = Application.Instance.GetCentralFilePath(doc.PathName);
                if (!String.IsNullOrEmpty(centralPath)) documentToSearchinProject = centralPath;
            }
            var projectId = doc.GetAssociatedProject();

            var projectDoc = Application.Instance.ProjectDocument;
            ProjectItem projectItem = projectDoc?.Project.GetItemByPathAndFolder(documentToSearchinProject, FolderRole.Main);

            if (null != projectDoc && null == projectItem)
            {
                if (RevitServerProvider.LooksLikeRevitServerPath(documentToSearchinProject))
                {
                    projectItem = projectDoc.Project.ItemsFlat.FirstOrDefault(
                        itm => null != itm.Document && null != itm.ParentFolder && itm.ParentFolder.FolderRole == FolderRole.Main && itm.Document.Repository.RepositoryType == RepositoryType.RevitServer && itm.Document.RepositoryId == documentToSearchinProject);
                }
                else if (ZalteRenPresentation.DmsExtenstions.LooksLikeDmsPath(documentToSearchinProject))
                {
                    // If no odmaid resolves from the raw path, the path is normalised with
                    // FixProjectWiseDocumentRealPath and resolved once more.
                    var odmaid = Extenstions.GetOdmaidWithConnectionSwitch(documentToSearchinProject);
                    if (String.IsNullOrEmpty(odmaid))
                    {
                        documentToSearchinProject = Application.FixProjectWiseDocumentRealPath(documentToSearchinProject);
                        odmaid = Extenstions.GetOdmaidWithConnectionSwitch(documentToSearchinProject);
                    }

                    if (!String.IsNullOrEmpty(odmaid))
                        projectItem = projectDoc.Project.ItemsFlat.FirstOrDefault(
                            itm => null != itm.Document && null != itm.ParentFolder && itm.ParentFolder.FolderRole == FolderRole.Main && itm.Document.Repository.RepositoryType == RepositoryType.PW && itm.Document.RepositoryId == odmaid);
                }
            }
            
            if (null != projectDoc && null == projectItem && RevitServerProvider.LooksLikeRevitServerPath(documentToSearchinProject))
            {
                projectItem = projectDoc.Project.ItemsFlat.FirstOrDefault(
                    itm => null != itm.Document && null != itm.ParentFolder && itm.ParentFolder.FolderRole == FolderRole.Main && itm.Document.Repository.RepositoryType == RepositoryType.RevitServer && itm.Document.RepositoryId == documentToSearchinProject);
            }

            // A document with no ZalteRenId value returns the path match directly, with no prompts
            // or project switch.
            if (null == projectId) return projectItem;

            var realProjectId = new ProjectId(projectId);
            // The associated project counts as open only when its Odmaid equals the currently open
            // project's Odmaid.
            var isThisProjectOpened = null != Application.Instance.ProjectDocument && Application.Instance.ProjectDocument.Odmaid == realProjectId.Odmaid;

            // The prompt is offered only when the document was found in the Main folder of the
            // open project but is associated with a different project. If the user answers No,
            // execution falls through to the project-switch branch.
            if (!isThisProjectOpened && suggestAssociateToCurrentProject && null != projectItem && projectItem.ParentFolder.FolderRole == FolderRole.Main && !avoidModalMessages)
            {
                if (Ump.Provider.MsgBox(LocalizedStrings.RevitUtils_GetProjectItem_, LocalizedStrings.RevitUtils_GetProjectItem_Project_association, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    var revitDoc = doc;
                    if (IsAssociateToProjectPossible(revitDoc, false))
                    {
                        // The association is written in a transaction but not saved, which is why
                        // the user is told to save or synchronise.
                        if (revitDoc.SetAssociatedProject(new ProjectId(Application.Instance.ProjectDocument).Id))
                            Ump.Provider.MsgBox(revitDoc.IsWorkshared ? LocalizedStrings.RevitUtils_GetProjectItem_Document_should_be_synchronised_to_keep_association : LocalizedStrings.RevitUtils_GetProjectItem_Document_should_be_saved_to_keep_association, LocalizedStrings.RevitUtils_GetProjectItem_Project_association, MessageBoxButton.OK, MessageBoxImage.Information);
                        else Ump.Provider.MsgBox(LocalizedStrings.RevitUtils_GetProjectItem_Association_is_failed, LocalizedStrings.RevitUtils_GetProjectItem_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
                    }


                    // The found item is returned whether or not re-association was possible or
                    // succeeded.
                    return projectItem;
                }
            }

            // Opens the associated project, raises the change notification, and then repeats the
            // path lookup in the new project's Main folder. Returns null when no project document
            // is open afterwards.
            if (allowChangeProject && !isThisProjectOpened)
            {
                Application.Instance.ProjectDocManager.OpenProject(realProjectId, avoidModalMessages);
                Application.Instance.ProjectViewModel.RaiseProjectChanged();

                if (null == Application.Instance.ProjectDocument) return null;

                return Application.Instance.ProjectDocument.Project.GetItemByPathAndFolder(documentToSearchinProject, FolderRole.Main);
            }

            return projectItem;
        }

        /// <summary>
        /// Joins the document and view titles, then replaces ':' with " -" and '.' with '-'. For
        /// example, "Tower" and "Sheet: A1.2" give "Tower Sheet - A1-2".
        /// </summary>
        public static String GetFilenameForView(this View view)
        {
            String s = view.Document.Title + " " + view.Title;
            return s.Replace(":", " -").Replace('.', '-');                       
        }

        /// <summary>
        /// Same replacements as GetFilenameForView, plus '/', '"' and '*' become '-'. For example,
        /// "Plan: L1/L2" gives "Plan - L1-L2".
        /// </summary>
        public static string GetTitleForPublishing(this View view)
        {
            String title = view.Title;
            title = title.Replace(":", " -");
            title = title.Replace('.', '-');
            title = title.Replace('/', '-');
            title = title.Replace('"', '-');
            title = title.Replace('*', '-');
            return title;
        }

        /// <summary>
        /// Non-workshared documents return false without reflection. Otherwise the non-public
        /// IsLocalModel property is read, and any reflection failure, including a missing property,
        /// leaves the result false.
        /// </summary>
        public static Boolean IsLocalCopy(this Document pDoc)
        {
            Boolean isLocalModel = false;
            if (pDoc.IsWorkshared)
            {
                try
                {
                    isLocalModel = (Boolean)pDoc.GetType().GetProperty("IsLocalModel", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(pDoc);
                }
                catch (Exception)
                {

                }
            }

            return isLocalModel;
        }

        /// <summary>
        /// Copies values from the project attribute source whose Name equals mapping.Source to the
        /// first attribute source of the document, following mapping.Map from source name to target
        /// name. Returns false only when the mapping, source or target is missing. Failures on
        /// single attributes are logged as warnings and skipped, and the method still returns true.
        /// </summary>
        public static bool UpdateAttributes(this Document doc, ProjectItem projectItem, ProjectDocument projectDoc, bool needTransaction = true)
        {
            using (new ScopesLogger())
            {

                var mapping = projectItem.ParentFolder.AttributeMapping;
                if (null == mapping)
                {
                    Ump.Provider.WriteError(LocalizedStrings.CannotUpdateAttrMappingNotDefined, true);
                    return false;
                }

                var sourceAttrSource = PwAttrHelper.GetProjectAttributeSources(projectDoc.Project, false).FirstOrDefault(s => s.Name == mapping.Source);
                if (null == sourceAttrSource)
                {
                    Ump.Provider.WriteError(LocalizedStrings.CannotUpdateAttrMappingSourceNotDefined, true);
                    return false;
                }

                // Update in active document
                var targetAttrSource = AttrHelper.GetAttributeSources(doc, false, true).FirstOrDefault();
                if (null == targetAttrSource)
                {
                    Ump.Provider.WriteError(LocalizedStrings.CannotUpdateAttrMappingTargetNotDefined, true);
                    return false;
                }

                foreach (IAttribute sa in sourceAttrSource.Attributes)
                {
                    string targetAttrName;
                    if (!mapping.Map.TryGetValue(sa.Name, out targetAttrName)) continue;
                    var ta = targetAttrSource.Attributes.FirstOrDefault(a => a.Name == targetAttrName);
                    if (null == ta) continue;

                    // One transaction per attribute, started only when needTransaction is true.
                    // Callers that already hold an open transaction pass false.
                    Transaction trans = new Transaction(doc, "set_attr");

                    try
                    {
                        if (needTransaction) trans.Start();
                        ta.Value = sa.Value;
                    }
                    catch
                    {
                        if (needTransaction) trans.RollBack();
                        Ump.Provider.WriteWarning(String.Format(LocalizedStrings.RevitUtils_UpdateAttributes_Failed_to_update_document_attribute_, ta.Name), true);
                        continue;
                    }

                    if (needTransaction) trans.Commit();
                }

                return true;
            }
        }

        /// <summary>
        /// Reads the association from a file on disk without opening it in Revit. Revit Server
        /// paths are delegated to the server provider. Other files are copied to a temp file,
        /// opened as a compound storage, and their "projectinformation" stream is read as a zip
        /// archive holding project.xml. Returns null when no value is found or any step fails.
        /// </summary>
        public static ProjectId GetProjectId(String documentPath)
        {
            using (new ScopesLogger())
            {

                if (String.IsNullOrEmpty(documentPath)) return null;

                var projectId = "";

                if (RevitServerProvider.LooksLikeRevitServerPath(documentPath)) 
                    return Application.Instance.RevitServer.GetProjectId(documentPath);

                var tmpDoc = Path.GetTempFileName();

                // Works on a temporary copy, so the original file is never opened by the storage
                // API.
                File.Copy(documentPath, tmpDoc, true);

                System.IO.Packaging.StorageInfo stInfo = null;
                Type stInfoType = null;
                object[] stInfoParams = new object[] {
                        tmpDoc,
                        System.IO.FileMode.Open,
                        System.IO.FileAccess.Read,
                        System.IO.FileShare.Read
                    };
                System.Reflection.BindingFlags stInfoFlags = BindingFlags.Instance | BindingFlags.Static | BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.NonPublic;

                try
                {
                    // StorageRoot is a non-public WindowsBase type, so its static Open(path, mode,
                    // access, share) is invoked by reflection. On failure the temp copy is
                    // deleted, stInfo stays null and the method returns null.
                    stInfoType = typeof(System.IO.Packaging.StorageInfo).Assembly.GetType("System.IO.Packaging.StorageRoot", true, false);
                    stInfo = stInfoType.InvokeMember("Open", stInfoFlags, null, null, stInfoParams) as System.IO.Packaging.StorageInfo;
                }
                catch (Exception)
                {
                    File.Delete(tmpDoc);
                }

                if (null == stInfo) return null;

                System.IO.Packaging.StreamInfo[] stInfos = stInfo.GetStreams();
                foreach (System.IO.Packaging.StreamInfo stI in stInfos)
                {
                    // Stream names are compared case-insensitively.
                    if (stI.Name.ToLower().Equals("projectinformation"))
                    {
                        System.IO.Stream data = null;
                        Stream str = null;
                        try
                        {
                            data = stI.GetStream(FileMode.Open, FileAccess.Read);
                            using (var archive = new ZipArchive(data, ZipArchiveMode.Read))
                            {
                                foreach (ZipArchiveEntry entry in archive.Entries)
                                {
                                    // Only the first entry whose full name ends in project.xml,
                                    // ignoring case, is parsed.
                                    if (!entry.FullName.ToLower().EndsWith("project.xml")) continue;

                                    str = entry.Open();
                                    if (null == str) break;

                                    var xDoc = new XmlDocument();
                                    xDoc.Load(str);

                                    // Matches any non-root element whose local name is ZalteRenId,
                                    // whatever its namespace, and takes the text of the first one.
                                    var xPIdNode = xDoc.SelectSingleNode("//*/*[local-name()=\"ZalteRenId\"]");
                                    if (null != xPIdNode) projectId = xPIdNode.InnerText;

                                    str.Close();
                                    str.Dispose();
                                    str = null;

                                    break;
                                }
                                // Leaves the stream loop after the first projectinformation stream
                                // has been read.
                                break;
                            }
                        }
                        catch
                        {
                        }
                        finally
                        {
                            // Releases the entry stream if parsing stopped early, and always
                            // releases the storage stream.
                            if (null != str)
                            {
                                str.Close();
                                str.Dispose();
                            }
                            if (null != data)
                            {
                                data.Close();
                                data.Dispose();
                            }
                        }
                    }
                }

                ProjectId res = null;
                try
                {
                    if (!String.IsNullOrEmpty(projectId)) res = new ProjectId(projectId);
                    // Closes the storage by reflection before deleting the temp copy. Any failure
                    // here is swallowed, and res keeps whatever was built before it.
                    stInfoType.InvokeMember("Close", stInfoFlags, null, stInfo, null);
                    File.Delete(tmpDoc);
                }
                catch { }

                return res;
            }
        }

        /// <summary>
        /// Uses the central path when one is known, otherwise the document path. Only Revit Server
        /// documents are checked: if the Project Information element is owned by another user, the
        /// failure is reported as a logged error or a message box, depending on avoidModalMessages,
        /// and false is returned. Every other document with ProjectInfo returns true.
        /// </summary>
        public static Boolean IsAssociateToProjectPossible(this Document doc, Boolean avoidModalMessages = false)
        {
            if (null == doc.ProjectInformation) return false;
            var documentToSearchinProject = Application.Instance.GetCentralFilePath(doc.PathName);
            if (null == documentToSearchinProject) documentToSearchinProject = doc.PathName;
            if (RevitServerProvider.LooksLikeRevitServerPath(documentToSearchinProject) && (WorksharingUtils.GetCheckoutStatus(doc, doc.ProjectInformation.Id) == CheckoutStatus.OwnedByOtherUser))
            {
                if (avoidModalMessages) Ump.Provider.WriteError(LocalizedStrings.RevitUtils_SetAssociatedProject_Failed_to_associate_project_Project_Info_workset_is_borrowed_by_another_user, true);
                else Ump.Provider.MsgBox(LocalizedStrings.RevitUtils_SetAssociatedProject_Failed_to_associate_project_Project_Info_workset_is_borrowed_by_another_user, LocalizedStrings.RevitUtils_GetProjectItem_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            return true;
        }
    }
}
