/*
 * Extension and helper methods that tie Revit documents to the plugin's DMS projects. The project
 * association is a text shared parameter on Project Information. GetAssociatedProject reads it,
 * SetAssociatedProject creates and sets it once IsAssociateToProjectPossible allows, and
 * GetProjectId reads it from a file's storage without Revit opening it. GetProjectItem resolves a
 * document to a project item and may prompt to associate it or open its stored project. Attribute
 * helpers move values between Revit parameters and DMS or project attributes through a folder's
 * mapping; the rest cover views, names, reflection into Revit internals and native string
 * resources.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization;
using System.Windows;
using System.Xml;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DmsApi;
using DmsApi.Interfaces;
using PwdiProject;
using ProjectPlugin.ProjectEditors;
using ProjectPlugin.RevitServer;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using UMP = PwdiProjectPresentation.Messages.Ump;
using PwdiProjectPresentation.Mappings;
using Environment = DmsApi.Environment;
using Path = System.IO.Path;
using ProjectItem = PwdiProject.ProjectItem;
using System.Reflection;
using System.Globalization;
using System.Text;
using SolriLia;

namespace ProjectPlugin.Utils
{
    /// <summary>
    ///     Provides extension methods for Revit document object
    /// </summary>
    internal static class RevitUtils
    {
        /// <summary>
        /// Name of the text shared parameter on Project Information that stores the associated
        /// project's ID; GetAssociatedProject reads it and SetAssociatedProject creates it.
        /// </summary>
        public const string PwdiProjectId = "PwdiProjectId";
        /// <summary>
        /// Group name under which SetAssociatedProject creates that parameter in the temporary
        /// shared parameter file.
        /// </summary>
        public const string GroupId = "DmsProject";

        /// <summary>
        /// Null and empty both become String.Empty, so callers can compare the result without a
        /// null check.
        /// </summary>
        public static string TryToLower(this string value)
        {
            return string.IsNullOrEmpty(value) ? String.Empty : value.ToLower();
        }

        public static bool IsA360Path(string documentPath)
        {
            return documentPath.ToUpper().StartsWith("A360://") || documentPath.ToUpper().StartsWith("BIM 360://");
        }

        /// <summary>
        /// Returns the value of the first Project Information parameter whose definition name
        /// equals PwdiProjectId. Null comes back when the document has no Project Information or no
        /// such parameter, and callers treat null as not associated.
        /// </summary>
        public static string GetAssociatedProject(this Document doc)
        {
            var pi = doc.ProjectInformation;
            if (pi == null) return null;

            foreach (Parameter parameter in pi.Parameters)
                if (parameter != null && PwdiProjectId == parameter.Definition.Name)
                    return parameter.AsString();
            return null;
        }

        /// <summary>
        /// Reaches the native document pointer through reflection. It invokes the non-public
        /// getMFCDoc, serializes the returned Pointer into a SerializationInfo and reads element 0
        /// of its private m_data array. A missing piece at any step yields IntPtr.Zero.
        /// </summary>
        public static IntPtr GetDocumentID(this Document doc)
        {
            if (doc == null) return IntPtr.Zero;
            var ptr = (Pointer)doc.GetType().InvokeMember("getMFCDoc", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.InvokeMethod, null, doc, null);
            if (ptr == null) return IntPtr.Zero;
            SerializationInfo serInfo = new SerializationInfo(typeof(Pointer), new FormatterConverter());

            ((ISerializable)ptr).GetObjectData(serInfo, new StreamingContext());
            FieldInfo mfield = serInfo.GetType().GetField("m_data", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.GetField);
            if (null == mfield)
                return IntPtr.Zero;
            var data = mfield.GetValue(serInfo) as object[];
            if (data == null)
                return IntPtr.Zero;
            return (IntPtr)data[0];
        }

        /// <summary>
        /// A missing parameter is created first; a separate transaction then sets it. Returns false
        /// when there is no Project Information, association is not possible, or either transaction
        /// throws. Failures are reported through the message provider.
        /// </summary>
        public static bool SetAssociatedProject(this Document doc, string projectId)
        {
            using (var sl = new ScopesLogger())
            {
                var pi = doc.ProjectInformation;
                if (pi == null) return false;
                if (!doc.IsAssociateToProjectPossible(true)) return false;
                if (GetAssociatedProject(doc) == null)
                {
                    var app = Application.Instance.UIApp.Application;
                    var sharedParameterPath = app.SharedParametersFilename;

                    // Revit creates shared parameter definitions only through a shared parameter
                    // file, so a fresh temporary file is swapped in. The finally block restores
                    // the previous file and deletes the temporary one on every path, including the
                    // failure return.
                    var temp = Path.GetTempFileName();
                    app.SharedParametersFilename = temp;

                    var ts = new Transaction(doc, "create_id");

                    try
                    {
                        var cs = app.Create.NewCategorySet();

                        cs.Insert(doc.Settings.Categories.get_Item(BuiltInCategory.OST_ProjectInformation));

                        var df = app.OpenSharedParameterFile().Groups.Create(GroupId);
                        // UserModifiable false keeps the ID out of normal user editing; the
                        // binding below attaches it as an instance parameter of the Project
                        // Information category under the Data group.
                        var defOptions = new ExternalDefinitionCreationOptions(PwdiProjectId, ParameterType.Text) { UserModifiable = false };
                        Definition def = df.Definitions.Create(defOptions);

                        ts.Start();
                        doc.ParameterBindings.Insert(def, app.Create.NewInstanceBinding(cs), BuiltInParameterGroup.PG_DATA);
                        ts.Commit();
                    }
                    catch
                    {
                        ts.RollBack();
                        UMP.Provider.WriteError(LocalizedStrings.RevitUtils_SetAssociatedProject_Failed_to_associate_project, true);
                        return false;
                    }
                    finally
                    {
                        app.SharedParametersFilename = sharedParameterPath;
                        File.Delete(temp);
                    }
                }

                // Searches again because the parameter may have just been bound above; the first
                // match gets the ID and the method returns from inside the loop.
                foreach (Parameter parameter in pi.Parameters)
                    if (parameter != null && PwdiProjectId == parameter.Definition.Name)
                    {
                        var ts = new Transaction(doc, "set_id");
                        try
                        {
                            ts.Start();
                            parameter.Set(projectId);
                            ts.Commit();
                        }
                        catch
                        {
                            ts.RollBack();
                            UMP.Provider.WriteError(LocalizedStrings.RevitUtils_SetAssociatedProject_Failed_to_associate_project, true);
                            return false;
                        }
                        return true;
                    }

                return true;
            }
        }

        /// <summary>
        /// Finds the open UI view showing the active view and zooms it to its own current corners,
        /// so the visible area stays the same. Nothing happens when no open UI view matches.
        /// </summary>
        public static void RefreshActiveView2(this UIDocument uiDoc)
        {
            View activeView = uiDoc.ActiveView;
            UIView uidoc = null;
            foreach (UIView ovw in uiDoc.GetOpenUIViews())
            {
                if (ovw.ViewId.Equals(activeView.Id))
                {
                    uidoc = ovw;
                    break;
                }
            }

            if (uidoc != null)
            {
                IList<XYZ> zoomCorners = uidoc.GetZoomCorners();
                uidoc.ZoomAndCenterRectangle(zoomCorners[0], zoomCorners[1]);
            }
        }

        /// <summary>
        /// Collects every non-template view whose element type exists and is not named "Drawing
        /// Sheet". The list is sorted by title ignoring case, so "b" comes before "C".
        /// </summary>
        public static List<View> GetAllViews(this Document doc)
        {
            var views = new List<View>();
            var fc = new FilteredElementCollector(doc);
            FilteredElementIterator viewIterator = fc.OfClass(typeof(View)).GetElementIterator();
            viewIterator.Reset();
            while (viewIterator.MoveNext())
            {
                var v = viewIterator.Current as View;
                if (v != null && !v.IsTemplate)
                {
                    var t = doc.GetElement(v.GetTypeId()) as ElementType;
                    if (t != null && !t.Name.Equals("Drawing Sheet")) views.Add(v);
                }
            }
            return views.OrderBy(a => a.Title, StringComparer.OrdinalIgnoreCase).ToList();
        }

        /// <summary>
        /// Maps parameter name to parameter. Unnamed parameters are skipped, and for repeated names
        /// the first one seen wins.
        /// </summary>
        public static Dictionary<string, Parameter> GetParameters(this View v)
        {
            var dict = new Dictionary<string, Parameter>();
            foreach (Parameter p in v.Parameters)
            {
                if (string.IsNullOrEmpty(p.Definition.Name)) continue;
                if (!dict.ContainsKey(p.Definition.Name))
                {
                    dict.Add(p.Definition.Name, p);
                }
            }
            return dict;
        }

        /// <summary>
        /// Builds name-to-text pairs, trying AsString first and falling back to AsValueString.
        /// Writable parameters go into dict and read-only ones into dict2, each keeping the first
        /// value per name. dict2 is merged only for names dict lacks, so a writable value beats a
        /// read-only one: read-only "Mark"="A" plus writable "Mark"="B" gives "Mark"="B". A null
        /// set yields an empty dictionary.
        /// </summary>
        public static Dictionary<string, string> GetAttributes(this ParameterSet parameters, bool ignoreInvisible = false, bool onlyWithValues = true)
        {
            var dict = new Dictionary<string, string>();
            var dict2 = new Dictionary<string, string>();
            if (parameters == null) return dict;
            foreach (Parameter p in parameters)
            {
                // With onlyWithValues false, parameters without a value are kept, and a null text
                // can end up stored as the value.
                if (!p.HasValue && onlyWithValues) continue;
                if (string.IsNullOrEmpty(p.Definition.Name)) continue;
                if (ignoreInvisible)
                {
                    // Only internal definitions are tested for Visible; parameters with other
                    // definition types pass the ignoreInvisible filter.
                    var id = p.Definition as InternalDefinition;
                    if (id != null && !id.Visible) continue;
                }
                var value = p.AsString();
                if (value == null)
                {
                    value = p.AsValueString();
                    if (value == null && onlyWithValues) continue;
                }
                if (p.IsReadOnly)
                {
                    if (!dict2.ContainsKey(p.Definition.Name))
                    {
                        dict2.Add(p.Definition.Name, value);
                    }
                }
                else
                {
                    if (!dict.ContainsKey(p.Definition.Name))
                    {
                        dict.Add(p.Definition.Name, value);
                    }
                }
            }
            foreach (var kvp in dict2)
            {
                if (!dict.ContainsKey(kvp.Key)) dict.Add(kvp.Key, kvp.Value);
            }
            return dict;
        }

        /// <summary>
        /// Converts the parameters with GetAttributes, keeping invisible ones and only those with
        /// values, and passes the result to the dictionary overload.
        /// </summary>
        public static bool AttributesToDmsDocument(this ParameterSet parameters, string publishDocOdmaid, ProjectFolder folder, List<Environment> environments)
        {
            using (new ScopesLogger())
            {
                return AttributesToDmsDocument(parameters.GetAttributes(ignoreInvisible: false), publishDocOdmaid, folder, environments);
            }
        }

        // modifies the dms document attributes due to specified project attribute mappings
        public static bool AttributesToDmsDocument(this Dictionary<string, string> attributes, string publishDocOdmaid, ProjectFolder folder, List<Environment> environments = null)
        {
            // Returns false when the folder has no mapping, no connection or login is available,
            // or no environment is found for the folder. Otherwise it returns true, even when
            // writing the attributes fails; that failure is only reported.
            using (new ScopesLogger())
            {
                if (folder.AttributeMapping == null) return false;
                Mapping m = folder.AttributeMapping;
                if (m == null) return false;
                Environment env;
                List<EnvironmentAttribute> defs;
                Dictionary<string, EnvironmentAttribute> defsD;
                // Without a caller-supplied list, the environments come from the folder's
                // connection, which is logged in first if needed.
                if (environments == null)
                {
                    IConnection conn = Dms.Provider.GetConnectionByFolder(folder.GetPwFolderOdmaid());
                    if (conn == null) return false;
                    if (!conn.IsLoggedIn && !conn.Login()) return false;
                    environments = conn.Environments;
                }
                env = Dms.Provider.Environment.GetFolderEnvironment(folder.GetPwFolderOdmaid(), environments);
                if (env == null) return false;
                defs = Dms.Provider.Environment.GetAttributeDefinitions(env);
                // Indexes the environment's attribute definitions by name. Mapped values are
                // written into these definition objects, and the whole list is then sent to
                // SetDocumentAttributes.
                defsD = defs.ToDictionary(a => a.Name);
                foreach (KeyValuePair<string, string> pair in attributes)
                {
                    // Map keys are Revit attribute names and values are DMS attribute names. A
                    // pair is skipped when it has no mapping, an empty target, or a target the
                    // environment does not define.
                    if (m.Map.TryGetValue(pair.Key, out string letName))
                    {
                        if (!string.IsNullOrEmpty(letName))
                        {
                            if (defsD.TryGetValue(letName, out EnvironmentAttribute attr))
                            {
                                string value = pair.Value;
                                // Convert.ChangeType turns the text into the attribute's type,
                                // e.g. "12" becomes the integer 12 for an integer attribute. A
                                // value that cannot convert only logs a warning and leaves that
                                // attribute unchanged.
                                try { attr.Value = Convert.ChangeType(value, attr.Type); }
                                catch
                                {
                                    UMP.Provider.WriteWarning(string.Format(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_setup_parameter_, pair.Key), true);
                                }
                            }
                        }
                    }
                }
                // Definitions not touched above are sent as well, with the values
                // GetAttributeDefinitions gave them.
                if (!Dms.Provider.Environment.SetDocumentAttributes(env, publishDocOdmaid, defs))
                {
                    UMP.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                }
                return true;
            }
        }

        /// <returns>the project item corresponded to the current document or null.</returns>
        /// <param name="suggestAssociateToCurrentProject">if true - suggest user associate document to opened project if possible.</param>
        public static ProjectItem GetProjectItem(this Document doc, bool suggestAssociateToCurrentProject = false, bool allowChangeProject = false, bool avoidModalMessages = false)
        {
            // Looks only among items in Project-role folders. It searches by path first, then by
            // Revit Server repository ID or by DMS odmaid. The association stored in the document
            // decides the rest: an unassociated document returns the item as found. Otherwise the
            // user may be asked to associate it with the open project, or the stored project may
            // be opened and searched again.
            if (doc == null) return null;
            string documentToSearchinProject = doc.PathName;

            // For workshared documents the central file path, when known, identifies the item
            // instead of the local copy's path.
            if (doc.IsWorkshared)
            {
                var centralPath = Application.Instance.GetCentralFilePath(doc.PathName);
                if (!string.IsNullOrEmpty(centralPath)) documentToSearchinProject = centralPath;
            }

            var associatedProject = GetAssociatedProject(doc);

            var projectDoc = Application.Instance.ProjectDocument;
            ProjectItem pi = projectDoc?.Project.GetItemByPathAndFolder(documentToSearchinProject, FolderRole.Project);

            if (projectDoc != null && pi == null && RevitServerProvider.LooksLikeRevitServerPath(documentToSearchinProject))
            {
                pi = projectDoc.Project.ItemsFlat.FirstOrDefault(itm => itm.Document != null &&
                                                                       itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Project &&
                                                                       itm.Document.Repository.RepositoryType == RepositoryType.RevitServer &&
                                                                       itm.Document.RepositoryId == documentToSearchinProject);
            }
            else if (projectDoc != null && pi == null && documentToSearchinProject.LooksLikeDmsPath())
            {
                // If the path yields no odmaid, it is rewritten with
                // FixProjectWiseDocumentRealPath and tried once more; later lookups also use the
                // rewritten path.
                string odmaid = documentToSearchinProject.GetOdmaidWithConnectionSwitch();
                if (string.IsNullOrEmpty(odmaid))
                {
                    documentToSearchinProject = Application.FixProjectWiseDocumentRealPath(documentToSearchinProject);
                    odmaid = documentToSearchinProject.GetOdmaidWithConnectionSwitch();
                }
                if (!string.IsNullOrEmpty(odmaid))
                {
                    pi = projectDoc.Project.ItemsFlat.FirstOrDefault(itm => itm.Document != null &&
                                                                           itm.ParentFolder != null &&
                                                                           itm.ParentFolder.FolderRole == FolderRole.Project &&
                                                                           itm.Document.Repository.RepositoryType == RepositoryType.PW &&
                                                                           itm.Document.RepositoryId == odmaid);
                }
            }

            // Runs the Revit Server lookup on the path as it stands now, which the DMS branch
            // above may have rewritten.
            if (projectDoc != null && pi == null && RevitServerProvider.LooksLikeRevitServerPath(documentToSearchinProject))
            {
                pi = projectDoc.Project.ItemsFlat.FirstOrDefault(itm => itm.Document != null &&
                                                                       itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Project &&
                                                                       itm.Document.Repository.RepositoryType == RepositoryType.RevitServer &&
                                                                       itm.Document.RepositoryId == documentToSearchinProject);
            }

            if (associatedProject == null) return pi;

            var projectId = new ProjectId(associatedProject);

            // Compares the open project document's odmaid with the one parsed from the stored ID.
            var projectAlreadyOpened = Application.Instance.ProjectDocument != null && Application.Instance.ProjectDocument.Odmaid == projectId.Odmaid;
            // The prompt appears only when the stored project is not the open one, the caller asks
            // for suggestions and allows dialogs, and the item is in a Project-role folder. A Yes
            // answer re-associates the document with the open project.
            if (!projectAlreadyOpened && suggestAssociateToCurrentProject && pi != null && pi.ParentFolder.FolderRole == FolderRole.Project &&
                !avoidModalMessages &&
                UMP.Provider.MsgBox(
                            LocalizedStrings.RevitUtils_GetProjectItem_,
                            LocalizedStrings.RevitUtils_GetProjectItem_Project_association,
                            MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                        MessageBoxResult.Yes)
            {
                var realDoc = doc;
                // Called without avoidModalMessages, so a Project Information element owned by
                // another user is reported in a message box here.
                if (realDoc.IsAssociateToProjectPossible())
                {
                    if (realDoc.SetAssociatedProject(new ProjectId(Application.Instance.ProjectDocument).Id))
                    {
                        // The new ID stays only in the model until it is saved, or synchronized
                        // when workshared, which this message tells the user.
                        UMP.Provider.MsgBox(realDoc.IsWorkshared
                         ? LocalizedStrings.RevitUtils_GetProjectItem_Document_should_be_synchronised_to_keep_association
                         : LocalizedStrings.RevitUtils_GetProjectItem_Document_should_be_saved_to_keep_association,
                         LocalizedStrings.RevitUtils_GetProjectItem_Project_association,
                         MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                    else
                    {
                        UMP.Provider.MsgBox(LocalizedStrings.RevitUtils_GetProjectItem_Association_is_failed,
                            LocalizedStrings.RevitUtils_GetProjectItem_Project_association,
                            MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
                return pi;
            }
            // Otherwise, when allowed, the stored project is opened and the item is searched again
            // by path only. The result is null when no project ends up open.
            if (allowChangeProject && !projectAlreadyOpened)
            {
                Application.Instance.ProjectDocManager.OpenProject(projectId, Application.Instance.ProjectViewModel.RecentListViewModel, avoidModalMessages);
                Application.Instance.ProjectViewModel.RaiseProjectChanged();
                if (Application.Instance.ProjectDocument == null) return null;
                return Application.Instance.ProjectDocument.Project.GetItemByPathAndFolder(documentToSearchinProject, FolderRole.Project);
            }
            return pi;

        }

        /// <summary>
        /// Example: document "Tower" with view "Floor Plan: L1.2" gives "Tower Floor Plan - L1-2".
        /// </summary>
        public static string GetFilenameForView(this View view)
        {
            return (view.Document.Title +
                    " " + view.Title).Replace(":", " -").Replace('.', '-');
        }

        /// <summary>
        /// Like GetFilenameForView, but without the document title, and it also replaces '/', '"'
        /// and '*' with '-', so "A/B*C" gives "A-B-C".
        /// </summary>
        public static string GetTitleForPublishing(this View view)
        {
            return view.Title.Replace(":", " -").Replace('.', '-').Replace('/', '-').Replace('\"', '-').Replace('*', '-');
        }

        /// <summary>
        /// Non-workshared documents always give false. For workshared ones the non-public
        /// IsLocalModel property is read through reflection, and any failure, including a missing
        /// property, yields false.
        /// </summary>
        public static bool IsLocalCopy(this Document pDoc)
        {
            bool isLocal = false;
            if (pDoc.IsWorkshared)
            {
                try
                {
                    PropertyInfo info = pDoc.GetType().GetProperty("IsLocalModel",
                        BindingFlags.NonPublic |
                        BindingFlags.Instance);

                    isLocal = (bool)info.GetValue(pDoc);
                }
                catch (Exception)
                {
                    isLocal = false;
                }
            }
            return isLocal;
        }

        /// <summary>
        /// Copies values from the project to the document. The project attribute source named by
        /// mapping.Source supplies the values, and the first Revit attribute source receives them.
        /// Each mapped attribute found on the Revit side is set in its own transaction; a failure
        /// rolls back, warns and moves on. Returns false only when the mapping or either source is
        /// missing, otherwise true.
        /// </summary>
        public static bool UpdateAttributes(this Document doc,
            ProjectItem projectItem,
            ProjectDocument projectDoc, bool needTransaction = true) // in project to doc direction
        {
            using (new ScopesLogger())
            {
                Mapping mapping = projectItem.ParentFolder.AttributeMapping;
                if (mapping == null)
                {
                    UMP.Provider.WriteError(LocalizedStrings.CannotUpdateAttrMappingNotDefined, true);
                    return false;
                }
                IAttributeSource projectSource = PwAttrHelper.GetProjectAttributeSources(projectDoc.Project).FirstOrDefault(s => s.Name == mapping.Source);
                if (projectSource == null)
                {
                    UMP.Provider.WriteError(LocalizedStrings.CannotUpdateAttrMappingSourceNotDefined, true);
                    return false;
                }
                IAttributeSource revitSource = AttrHelper.GetAttributeSources(doc, false).FirstOrDefault();
                if (revitSource == null)
                {
                    UMP.Provider.WriteError(LocalizedStrings.CannotUpdateAttrMappingTargetNotDefined, true);
                    return false;
                }
                foreach (IAttribute pAttr in projectSource.Attributes)
                {
                    if (mapping.Map.TryGetValue(pAttr.Name, out string targetAttrName))
                    {
                        IAttribute rAttr = revitSource.Attributes.FirstOrDefault(a => a.Name == targetAttrName);
                        if (rAttr != null)
                        {
                            // With needTransaction false the transaction is created but never
                            // started, so the change depends on a transaction the caller already
                            // has open.
                            Transaction tr = new Transaction(doc, "set_attr");
                            try
                            {
                                if (needTransaction)
                                    tr.Start();

                                rAttr.Value = pAttr.Value;
                            }
                            catch
                            {
                                if (needTransaction)
                                    tr.RollBack();
                                UMP.Provider.WriteWarning(string.Format(LocalizedStrings.RevitUtils_UpdateAttributes_Failed_to_update_document_attribute_, rAttr.Name), true);
                                continue;
                            }
                            if (needTransaction)
                                tr.Commit();
                        }
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Reads the stored project ID from a file without Revit opening it, delegating Revit
        /// Server paths to the server provider. The result is null for an empty path, an unreadable
        /// storage or a file with no ID.
        /// </summary>
        public static ProjectId GetProjectId(string documentPath)
        {
            using (new ScopesLogger())
            {
                if (string.IsNullOrEmpty(documentPath)) return null;
                string projectId = "";
                if (RevitServerProvider.LooksLikeRevitServerPath(documentPath))
                {
                    return Application.Instance.RevitServer.GetProjectId(documentPath);
                }

                // The structured storage is opened on a temporary copy rather than on the document
                // file itself.
                string tempFile = Path.GetTempFileName();
                File.Copy(documentPath, tempFile, true);

                System.IO.Packaging.StorageInfo storageInfoFile = null;
                Type objType = null;
                object[] openingArgs = { tempFile, FileMode.Open, FileAccess.Read, FileShare.Read };
                var bindingFlags = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.InvokeMethod;
                try
                {
                    // StorageRoot is not public, so its Open method is called through reflection
                    // with read-only access. On failure the copy is deleted and null is returned.
                    objType = typeof(System.IO.Packaging.StorageInfo).Assembly.GetType("System.IO.Packaging.StorageRoot", true);
                    storageInfoFile = (System.IO.Packaging.StorageInfo)objType.InvokeMember("Open", bindingFlags, null, null, openingArgs);
                }
                catch (Exception)
                {
                    File.Delete(tempFile);
                }

                if (storageInfoFile == null) return null;
                foreach (System.IO.Packaging.StreamInfo i in storageInfoFile.GetStreams())
                {
                    if (i.Name.ToLower().Equals("projectinformation")) //in RVC file only this stream is interesting
                    {
                        try
                        {
                            // The projectinformation stream is read as a zip archive. The first
                            // entry ending in "project.xml" is parsed, and any element named
                            // PwdiProjectId at least two levels deep supplies the ID. The break
                            // after the archive ends the stream loop, so only the first matching
                            // stream that opens without error is read.
                            using (ZipArchive za = new ZipArchive(i.GetStream(FileMode.Open, FileAccess.Read), ZipArchiveMode.Read))
                            {
                                foreach (ZipArchiveEntry entry in za.Entries)
                                {
                                    if (entry.FullName.ToLower().EndsWith("project.xml"))
                                    {
                                        using (Stream s = entry.Open())
                                        {
                                            if (s == null) break;
                                            var doc = new XmlDocument();
                                            doc.Load(s);
                                            XmlNode tmp = doc.SelectSingleNode("//*/*[local-name()=\"PwdiProjectId\"]");
                                            if (tmp != null)
                                            {
                                                projectId = tmp.InnerText;
                                            }
                                            break;
                                        }
                                    }
                                }
                                break;
                            }
                        }
                        catch
                        {
                            //any internal errors
                        }
                    }
                }
                // An empty ID gives null. The storage is closed and the copy deleted here, and
                // errors in either are swallowed.
                ProjectId result = null;
                try
                {
                    if (!string.IsNullOrEmpty(projectId))
                    {
                        result = new ProjectId(projectId);
                    }
                    objType?.InvokeMember("Close", bindingFlags, null, storageInfoFile, null);
                    File.Delete(tempFile);
                }
                catch
                {
                    //any internal errors
                }
                return result;
            }
        }

        /// <summary>
        /// Returns false when there is no Project Information; the central path is preferred over
        /// the document path. For Revit Server paths, association is refused when Project
        /// Information is owned by another user. That refusal is logged as an error when
        /// avoidModalMessages is true, or shown in a message box otherwise. Any other document with
        /// Project Information passes.
        /// </summary>
        public static bool IsAssociateToProjectPossible(this Document doc, bool avoidModalMessages = false)
        {
            if (doc.ProjectInformation == null) return false;
            var path = Application.Instance.GetCentralFilePath(doc.PathName) ?? doc.PathName;
            if (RevitServerProvider.LooksLikeRevitServerPath(path) &&
                CheckoutStatus.OwnedByOtherUser == WorksharingUtils.GetCheckoutStatus(doc, doc.ProjectInformation.Id))
            {
                if (avoidModalMessages)
                {
                    UMP.Provider.WriteError(
                        LocalizedStrings
                            .RevitUtils_SetAssociatedProject_Failed_to_associate_project_Project_Info_workset_is_borrowed_by_another_user
                        , true);
                }
                else
                {
                    UMP.Provider.MsgBox(
                        LocalizedStrings
                            .RevitUtils_SetAssociatedProject_Failed_to_associate_project_Project_Info_workset_is_borrowed_by_another_user,
                        LocalizedStrings.RevitUtils_GetProjectItem_Project_association,
                        MessageBoxButton.OK, MessageBoxImage.Error);
                }
                return false;
            }

            return true;
        }

        /// <summary>
        /// Loads the library from resourcesLocation, which defaults to a culture folder under the
        /// application base such as "en-US". It reads string resourceID into a 1024-character
        /// buffer. Returns "" when the library cannot be loaded or LoadString returns 0.
        /// </summary>
        public static string GetRevitResourceString(string resourceFileName, int resourceID, string resourcesLocation = "")
        {
            var result = "";
            if (string.IsNullOrEmpty(resourcesLocation))
            {
                resourcesLocation = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CultureInfo.CurrentUICulture.Name);
            }
            IntPtr hResource = Win32.LoadLibraryEx(Path.Combine(resourcesLocation, resourceFileName), IntPtr.Zero, 2u);
            if (IntPtr.Zero != hResource)
            {
                var buffer = new StringBuilder(1024);
                if (Win32.LoadString(hResource, (uint)resourceID, buffer, 1024) != 0)
                {
                    result = buffer.ToString();
                }
            }
            return result;
        }
    }
}
