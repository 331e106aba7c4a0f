/*
 * Keeps the single current project and handles opening, switching and closing it. Projects come
 * from either DMS documents addressed by ODMA ids or project-share documents addressed by any
 * other id. LoadProject picks the source, checks that it is reachable, and refreshes the local
 * copy. It either reports the failure and returns null or builds a ProjectDocument. The
 * OpenProject overloads add locking, error reporting and an offline path, then hand the loaded
 * document to SelectProject. SelectProject replaces CurrentProject, updates the recent list and
 * raises PropertyChanged. DenyChangeProject, set by ProjectDocumentLocker, freezes switching to
 * another project.
 */
using DmsApi;
using DmsApi.Storage;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows;

namespace SolriLia
{
    public class ProjectDocumentManager : PropertyObservable
    {
        /// <summary>
        /// While true, both OpenProject overloads load nothing and only report whether the
        /// requested id is already current. SelectProject also refuses a different project, unless
        /// there is no current project at all.
        /// </summary>
        internal bool DenyChangeProject { get; set; }

        public ProjectDocument CurrentProject { get; private set; }

        /// <summary>
        /// Updated after each successful open of an ODMA id, taking the folder of the opened DMS
        /// document.
        /// </summary>
        public string LastUsedProjectFolderOdmaId { get; set; }

        /// <summary>
        /// When false, non-ODMA ids are refused with the NoPSHosting error, both here and on the
        /// offline path of OpenProject(ProjectId).
        /// </summary>
        public bool ProjectCanBeHostedOnShare { get; set; }

        /// <summary>
        /// Returns null after reporting each failure it detects, using WriteError when
        /// noModalMessages is set and message boxes otherwise. It throws NotSupportedException when
        /// the project has no loaded version, plus anything the document constructors throw.
        /// recentList is only used to offer removing a project that could not be opened.
        /// </summary>
        public ProjectDocument LoadProject(string odmaId, RecentListViewModel recentList = null, bool noModalMessages = false)
        {
            IProjectDocument document;
            PwdiProjectPresentation.ProjectPresentation.RecentListItem item;

            if (OdmaidExctenstions.IsOdmaid(odmaId))
            {
                var conn = Dms.Provider.GetConnectionByDocument(odmaId);
                // An explicit DMS open is needed only when the document has no logged-in
                // connection or that connection is not the active one. Otherwise the document is
                // built directly.
                if (conn == null || !conn.IsLoggedIn || Dms.Provider.ActiveConnection != conn)
                {
                    bool loggedOff = true;
                    // nautoLogon starts true and is passed by reference, so Open may change it.
                    // Its value afterwards is not read.
                    var nautoLogon = loggedOff;

                    if (!Dms.Provider.Document.Open(odmaId, OpenDocumentMode.dmOpenNautolink, out string path, ref nautoLogon))
                    {
                        // A known but logged-off connection is looked up again before the checks
                        // below. Those checks only offer recent-list removal when the connection
                        // is logged in.
                        if (conn != null && !conn.IsLoggedIn)
                            conn = Dms.Provider.GetConnectionByDocument(odmaId);
                        if (noModalMessages)
                        {
                            Messages.Ump.Provider.WriteError(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_, true);
                            return null;
                        }
                        // The removal offer needs a logged-in connection, a recent list, and an
                        // entry with this exact ODMA id. In every other case a plain error box is
                        // shown.
                        if (conn != null && conn.IsLoggedIn && recentList != null && (item = recentList.Items.FirstOrDefault(i => i.Odmaid == odmaId)) != null)
                        {
                            if (MessageBoxResult.Yes == Messages.Ump.Provider.MsgBox(
                            String.Format(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_0_Would_you_like_to_remove_it_from_Recent_Projects_list_, item.Moniker.GetFileName(), item.Moniker),
                            LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.YesNo, MessageBoxImage.Error))
                                recentList.RemoveProjectItem(item);
                        }
                        else
                            Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_, LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
                        return null;
                    }
                }
                var doc = DmsDocument.FromOdmaid(Dms.Provider, odmaId);
                document = new PwProjectDocument(doc);
            }
            else
            {
                if (!ProjectCanBeHostedOnShare)
                {
                    Messages.Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                    return null;
                }
                // Any id that is not an ODMA id is treated as a project-share address. GetExist
                // also returns the HTTP status, so the messages below can tell "not found" from a
                // failed request.
                document = new ProjectShareDocument(odmaId);
                if (!((ProjectShareDocument)document).GetExist(out HttpStatusCode status))
                {
                    if (noModalMessages)
                    {
                        Messages.Ump.Provider.WriteError(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_, true);
                        return null;
                    }
                    if (recentList != null && (item = recentList.Items.FirstOrDefault(i => i.Odmaid == odmaId)) != null)
                    {
                        if (MessageBoxResult.Yes == Messages.Ump.Provider.MsgBox(
                            String.Format(LocalizedStrings.ProjectDocumentManager_OpenProject_Would_you_like_to_remove_it_from_Recent_Projects_list_, item.Moniker),
                            LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.YesNo, MessageBoxImage.Error))
                            recentList.RemoveProjectItem(item);
                    }
                    else
                    {
                        // An OK status with a missing document means the share answered but has no
                        // such project. Any other status is turned into an error description.
                        if (status == HttpStatusCode.OK)
                            Messages.Ump.Provider.MsgBox(
                                LocalizedStrings.ProjectDocumentManager_OpenProject_NotFound,
                                LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
                        else
                            Messages.Ump.Provider.MsgBox(
                                LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + "\n" + ErrorUtils.ToErrorDescription(status, LocalizedStrings.Project),
                                LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    return null;
                }
            }

            // Both sources meet here: the local copy is refreshed first, and only an OK status
            // lets the ProjectDocument be built on it.
            var updateStatus = document.UpdateLocalCopy();
            if (updateStatus != HttpStatusCode.OK)
            {
                if (noModalMessages)
                    Messages.Ump.Provider.WriteError(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + " " +
                                ErrorUtils.ToErrorDescription(updateStatus, LocalizedStrings.ProjectDocumentManager_OpenProject_Project), true);
                else
                    Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + "\n" +
                                ErrorUtils.ToErrorDescription(updateStatus, LocalizedStrings.ProjectDocumentManager_OpenProject_Project),
                                LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
                return null;
            }

            var projDoc = new ProjectDocument(document);
            // An empty LoadedVersion counts as an unreadable format. OpenProject catches the
            // exception and reports the project as corrupted.
            if (String.IsNullOrEmpty(projDoc.Project.LoadedVersion))
                throw new NotSupportedException("Incorrect project format");
            return projDoc;
        }

        /// <summary>
        /// Returns true only when the project loads and SelectProject accepts it. Any exception
        /// closes the current project too, then reports corruption and returns false.
        /// </summary>
        public bool OpenProject(string odmaid, RecentListViewModel list = null, bool noModalMessages = false)
        {
            using (new ScopesLogger())
            {
                // For example, locked with current project "A": a request for "A" returns true, a
                // request for "B" returns false, and neither loads anything.
                if (DenyChangeProject)
                    return CurrentProject == null ? false : CurrentProject.Odmaid == odmaid;

                try
                {
                    ProjectDocument doc = LoadProject(odmaid, list, noModalMessages);
                    if (doc == null)
                        return false;

                    // The cast holds because LoadProject wraps every ODMA id in a
                    // PwProjectDocument.
                    if (odmaid.IsOdmaid())
                        LastUsedProjectFolderOdmaId = ((PwProjectDocument)doc.Document).FolderOdmaId;

                    return SelectProject(doc, list);
                }
                catch (Exception e)
                {
                    CloseCurrentProject();
                    if (noModalMessages)
                    {
                        Messages.Ump.Provider.WriteError(LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted, true);
                        Messages.Ump.Provider.WriteError(LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted + " - " + e.Message, false);
                    }
                    else
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted,
                            LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true at once if the project is already current. When logged in to the DMS, it
        /// defers to the string overload. Otherwise it builds the project straight from the local
        /// file at pid.Path. If that file is missing, it still falls back to the string overload.
        /// </summary>
        public bool OpenProject(ProjectId pid, RecentListViewModel list = null, bool noModalMessages = false)
        {
            using (new ScopesLogger())
            {
                if (DenyChangeProject)
                    return CurrentProject == null ? false : CurrentProject.Odmaid == pid.Odmaid;

                if (CurrentProject != null && CurrentProject.Odmaid == pid.Odmaid)
                {
                    return true;
                }
                if (Dms.Provider.IsLoggedIn)
                {
                    return OpenProject(pid.Odmaid, list, noModalMessages);
                }
                else
                {
                    if (File.Exists(pid.Path))
                    {
                        try
                        {
                            // Offline opening still honours ProjectCanBeHostedOnShare for non-ODMA
                            // ids.
                            if (!pid.Odmaid.IsOdmaid() && !ProjectCanBeHostedOnShare)
                            {
                                Messages.Ump.Provider.WriteError(LocalizedStrings.NoPSHosting, true);
                                return false;
                            }

                            // The local file is read without any DMS or share access. A missing
                            // version is rejected as in LoadProject.
                            ProjectDocument doc = new ProjectDocument(pid);
                            if (String.IsNullOrEmpty(doc.Project.LoadedVersion))
                                throw new NotSupportedException("Incorrect project format");
                            return SelectProject(doc, list);
                        }
                        catch
                        {
                        }
                    }
                    else
                        return OpenProject(pid.Odmaid, list, noModalMessages);
                    // Reached only when opening the existing local file threw. That exception is
                    // discarded and a generic "cannot open" error is shown instead.
                    if (noModalMessages)
                        Messages.Ump.Provider.WriteError(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project, true);
                    else
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project,
                            LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
                }
                return false;
            }
        }

        /// <summary>
        /// Returns false without changing anything in three cases: locked to a different project, a
        /// deleted project, or a disconnected project whose settings ask for an update on open.
        /// Otherwise the new project becomes current and true is returned.
        /// </summary>
        public bool SelectProject(ProjectDocument project, RecentListViewModel recentList)
        {
            using (new ScopesLogger())
            {
                if (DenyChangeProject && CurrentProject != null && CurrentProject.Odmaid != project.Odmaid)
                    return false;

                if (project.IsDeleted)
                    return false;

                if (!project.IsConnected && project.Project != null && project.Project.UpdateProjectOnOpen)
                    return false;


                // Observers get two notifications: one with CurrentProject null from
                // CloseCurrentProject, then one with the new project.
                CloseCurrentProject();

                CurrentProject = project;

                if (recentList != null)
                {
                    // The project goes to the recent list, and the browser's issue list is cleared
                    // for the new project.
                    recentList.AddProjectDocument(project.Document);
                    if (recentList.ProjectBrowserViewModel != null)
                    {
                        recentList.ProjectBrowserViewModel.ClearIssuesCmd.Execute(null);
                    }
                }

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CurrentProject));
            }

            return true;
        }

        /// <summary>
        /// With no current project, it only sets null again and raises the change notification.
        /// </summary>
        public void CloseCurrentProject()
        {
            using (new ScopesLogger())
            {
                if (CurrentProject != null)
                    CurrentProject.Close();
                CurrentProject = null;

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CurrentProject));
            }
        }

        /// <summary>
        /// Optional. Both TrackFeature overloads do nothing while it is null.
        /// </summary>
        public IFeatureTrackingProvider FeatureTracking { get; set; }

        internal void TrackFeature(string feature)
        {
            if (FeatureTracking != null)
                FeatureTracking.TrackFeatureUsage(feature, null);
        }


        internal void TrackFeature(string feature, string odmaid)
        {
            if (FeatureTracking != null)
                FeatureTracking.TrackFeatureUsage(feature, odmaid);
        }
        /// <summary>
        /// Reads and writes LocalizedStrings.Culture, which is set on the type itself, so changing
        /// it affects every string looked up through that class.
        /// </summary>
        public CultureInfo Culture
        {
            get
            {
                return LocalizedStrings.Culture;
            }
            set
            {
                LocalizedStrings.Culture = value;
            }
        }
    }
}
