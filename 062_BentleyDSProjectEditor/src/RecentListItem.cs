/*
 * Represents one entry of the recent-documents list and opens it on demand. Each entry keeps a DMS
 * document id, a moniker and a display name, and round-trips through one ';'-separated string so
 * the owning RecentListViewModel can keep it in settings. Both commands use the entry's id with
 * the shared ProjectEditorViewModel. One opens the document as a project, working out read-only or
 * read-write access with the DMS provider. The other opens it read-only as a master drawing. A
 * failed open is reported in a message window, and on success the editor switches its visible
 * view.
 */
using DmsApi.Interfaces;
using DmsApi.Storage;
using System;
using System.Linq;
using System.IO;
using DmsApi;
using Bentley.DSProjectEditor.Properties;

namespace Bentley.DSProjectEditor
{
    public class RecentListItem : PropertyObservable
    {
        /// <summary>
        /// Separates the stored fields, and FromString splits on every occurrence, so a ';' inside
        /// a field would shift the fields read back.
        /// </summary>
        const char Delimiter = ';';

        public string Name { get; internal set; }
        public string Odmaid { get; internal set; }
        public string Moniker { get; internal set; }

        /// <summary>
        /// Takes the editor view model from the owning list, so the list's ProjectEditorViewModel
        /// must already be set; RecentListViewModel sets it before loading items.
        /// </summary>
        public RecentListItem(RecentListViewModel list)
        {
            OpenRecentProjectCmd = new RelayCommand(OpenRecentProjectCmdCanExecute, OpenRecentProjectCmdExecute);
            OpenRecentDrawingCmd = new RelayCommand(OpenRecentDrawingCmdCanExecute, OpenRecentDrawingCmdExecute);
            this.ProjectEditorViewModel = list.ProjectEditorViewModel;
        }

        ProjectEditorViewModel ProjectEditorViewModel { get; set; }

        /// <summary>
        /// Serialised form read back by FromString, in the order id, moniker, name: id X, moniker
        /// C:\p\a.dgn and name a.dgn give "X;C:\p\a.dgn;a.dgn".
        /// </summary>
        public override string ToString()
        {
            return Odmaid + Delimiter + Moniker + Delimiter + Name;
        }
        /// <summary>
        /// Expects at least the id and moniker fields. When the name field is absent, the name
        /// falls back to the last path segment of the moniker, so "X;C:\p\a.dgn" yields the name
        /// "a.dgn". Fields after the third are ignored.
        /// </summary>
        public static RecentListItem FromString(string item, RecentListViewModel list)
        {
            var data = item.Split(Delimiter);
            return new RecentListItem(list) { Odmaid = data[0], Moniker = data[1], Name = data.Length > 2 ? data[2] : Path.GetFileName(data[1]) };
        }

        public RelayCommand OpenRecentProjectCmd { get; set; }
        public RelayCommand OpenRecentDrawingCmd { get; set; }

        /// <summary>
        /// Opens the entry as a project. If a project with the same id is already open, it only
        /// switches to the project view. Otherwise the access mode is negotiated below, and
        /// answering No to either prompt cancels the open.
        /// </summary>
        public void OpenRecentProjectCmdExecute(object parameter)
        {
            var isReadOnlyMode = false;

            if (ProjectEditorViewModel.OpenedProjects.Any(v => v.ProjectModel.Document.OdmaId == Odmaid))
            {
                ProjectEditorViewModel.ProjectView = true;
                return;
            }

            // The mode starts read-only when the provider reports the document as not writable.
            // The two prompts below are asked only while write access is still intended, and
            // accepting either downgrades to read-only.
            isReadOnlyMode = !Dms.Provider.DocumentInfo.GetIsWritable(Odmaid);

            // Nothing is opened without a provider login.
            if (!Dms.Provider.IsLoggedIn) return;

            // Если документ редактируется в партнере.
            if (!isReadOnlyMode && DocumentUsageType.UsedForWrite == Dms.Provider.Document.IsUsedByPartner(Odmaid))
            {

                if (System.Windows.MessageBoxResult.No == MessageWindow.Show(new MvModel
                {
                    UpperText = Localisation.ProjectOpenInOtherApp,
                    Caption = Localisation.ProjectOpenInOtherAppCaption,
                    Buttons = System.Windows.MessageBoxButton.YesNo,
                    Image = System.Windows.MessageBoxImage.Question
                }))
                {
                    return;
                }
                isReadOnlyMode = true;
            }

            // Если документ является версией.
            if (!isReadOnlyMode && Odmaid.IsVersion())
            {
                if (System.Windows.MessageBoxResult.No == MessageWindow.Show(new MvModel
                {
                    UpperText = Localisation.ProjectCantBeOpenForEdit,
                    Caption = Localisation.ProjectCantBeOpenForEditCaption,
                    Buttons = System.Windows.MessageBoxButton.YesNo,
                    Image = System.Windows.MessageBoxImage.Question
                }))
                {
                    return;
                }

                isReadOnlyMode = true;
            }

            // The first attempt uses the normal mode. If it fails, the method gives up silently
            // when the document's connection exists but is logged out. Otherwise it tries again,
            // using ReadWriteNoSync for write access and the same read-only mode otherwise.
            var m_document = Dms.Provider.Storage.OpenDetached(Odmaid, isReadOnlyMode ? OpenDocumentMode.ReadOnly : OpenDocumentMode.ReadWrite);

            if (m_document == null)
            {
                var connection = Dms.Provider.GetConnectionByDocument(Odmaid);
                if (connection != null && !connection.IsLoggedIn) return;

                m_document = Dms.Provider.Storage.OpenDetached(Odmaid, isReadOnlyMode ? OpenDocumentMode.ReadOnly : OpenDocumentMode.ReadWriteNoSync);

                if (m_document == null)
                {
                    MessageWindow.Show(new MvModel
                                        {
                                            UpperText = Localisation.Failed_to_open_the_Project,
                                            Caption = Localisation.Error,
                                            MonikerList = new System.Collections.Generic.List<string> { Moniker },
                                            Buttons = System.Windows.MessageBoxButton.OK,
                                            Image = System.Windows.MessageBoxImage.Hand
                                        });
                    return;
                }
            }

            //Если документ только в режиме чтения попытаемся выполнить lock
            if (m_document.IsReadOnly && !isReadOnlyMode)
            {
                // A document that came back read-only while write access was wanted must be locked
                // before editing. If locking fails, an error naming the document's moniker is
                // shown and nothing is opened.
                if (!m_document.Lock())
                {
                    MessageWindow.Show(
                                         new MvModel
                                         {
                                             UpperText = Localisation.Failed_to_open_the_Project__cannot_lock_the_document,
                                             MonikerList = new System.Collections.Generic.List<string> { m_document.Moniker },
                                             Caption = Localisation.Error,
                                             Buttons = System.Windows.MessageBoxButton.OK,
                                             Image = System.Windows.MessageBoxImage.Hand
                                         });
                    return;
                }
            }

            // The negotiated mode is passed on, so the opened project matches the access that was
            // actually obtained.
            ProjectEditorViewModel.OpenProject(m_document, isReadOnlyMode);
            ProjectEditorViewModel.ProjectView = true;
        }

        /// <summary>
        /// Always enabled; whether opening is possible is decided inside the execute method.
        /// </summary>
        public Boolean OpenRecentProjectCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Opens the entry read-only as a master drawing and, on success, switches to the explorer
        /// view. It retries once in the same mode unless the document's connection exists and is
        /// logged out.
        /// </summary>
        public void OpenRecentDrawingCmdExecute(object parameter)
        {
            var dgnDocument = Dms.Provider.Storage.OpenDetached(Odmaid, OpenDocumentMode.ReadOnly);
            if (dgnDocument == null)
            {
                var connection = Dms.Provider.GetConnectionByDocument(Odmaid);
                if (connection != null && !connection.IsLoggedIn) return;

                dgnDocument = Dms.Provider.Storage.OpenDetached(Odmaid, OpenDocumentMode.ReadOnly);

                if (dgnDocument == null)
                {
                    MessageWindow.Show(
                                        new MvModel
                                         {
                                             UpperText = Localisation.Failed_to_open_the_drawing,
                                             Caption = Localisation.Error,
                                             MonikerList = new System.Collections.Generic.List<string> { Moniker },
                                             Buttons = System.Windows.MessageBoxButton.OK,
                                             Image = System.Windows.MessageBoxImage.Hand
                                         });
                    return;
                }
            }

            ProjectEditorViewModel.OpenMaster(dgnDocument, true);
            ProjectEditorViewModel.ExplorerView = true;

        }

        /// <summary>
        /// Always enabled, like the project command.
        /// </summary>
        public Boolean OpenRecentDrawingCmdCanExecute(object parameter)
        {
            return true;
        }

    }
}
