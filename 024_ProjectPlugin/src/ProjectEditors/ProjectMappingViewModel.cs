/*
 * Drives the mapping editor's list of project attribute sources. Three relay commands add, edit or
 * delete a source through a ProjectAttrSourceWindow or confirmation boxes, then update both the
 * project (_prj) and the AllSources collection. Add and delete run inside a ProjectLocker and set
 * its NeedUpdate flag once they change the project. Each successful change sets _sourcesChanged,
 * which feeds HaveChanges, and raises CanSaveChanges. When SelectedSource changes, command
 * availability is re-queried.
 */
using Autodesk.Revit.DB;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Mappings;
using PwdiProjectPresentation.Messages;
using SolriLia;
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace ProjectPlugin.ProjectEditors
{
    class ProjectMappingViewModel : MappingViewModel
    {
        public ProjectMappingViewModel(Document doc, ProjectDocument prj, Mapping m) : base(doc, prj, m)
        {
            AddCmd = new RelayCommand(AddCmdCanExecute, AddCmdExecute);
            EditCmd = new RelayCommand(EditCmdCanExecute, EditCmdExecute);
            DeleteCmd = new RelayCommand(DeleteCmdCanExecute, DeleteCmdExecute);
            // Listening to its own notifications lets command availability follow SelectedSource.
            PropertyChanged += PropertyChangedEventHandler;
            _sourcesChanged = false;
        }

        #region Properties

        public RelayCommand AddCmd { get; set; }
        public RelayCommand EditCmd { get; set; }
        public RelayCommand DeleteCmd { get; set; }

        /// <summary>
        /// Set by any completed add, edit or delete of a source and cleared only in the
        /// constructor, so once set it keeps HaveChanges true for this view model's lifetime.
        /// </summary>
        private bool _sourcesChanged;

        private string _thisAssembly = null;    //name of this Assembly
        /// <summary>
        /// Reads the executing assembly's file name without extension once and caches it; for
        /// ProjectPlugin.dll it gives ProjectPlugin, the component name the image properties below
        /// put into their pack URIs.
        /// </summary>
        public string ThisAsembly
        {
            get
            {
                if (_thisAssembly == null)
                {
                    string assemblyPath = Assembly.GetExecutingAssembly().Location;
                    _thisAssembly = System.IO.Path.GetFileNameWithoutExtension(assemblyPath);
                }
                return _thisAssembly;
            }
        }

        /// <summary>
        /// Image path for toolbat commands
        /// </summary>
        public string AddImage { get { return string.Format("pack://application:,,,/{0};component/Images/Commands/Add_16.png", ThisAsembly); } }
        public string EditImage { get { return string.Format("pack://application:,,,/{0};component/Images/Commands/Edit_16.png", ThisAsembly); } }
        public string RemoveImage { get { return string.Format("pack://application:,,,/{0};component/Images/Commands/Delete_16.png", ThisAsembly); } }
        #endregion

        #region Methods

        #region override

        public bool AddCmdCanExecute(object parameter)
        {
            return EnableEdit && !ReadOnlyModel;
        }

        /// <summary>
        /// The new source gets its Guid before the dialog opens. On OK it goes into the project
        /// and, wrapped through a ProjectAttrReader, into AllSources; on Cancel neither changes.
        /// </summary>
        public void AddCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (ProjectLocker locker = new ProjectLocker(_prjDoc))
                {
                    ObservableCollection<IAttributeSource> all = AllSources;
                    ProjectAttrSourceEditorViewModel VM = new ProjectAttrSourceEditorViewModel(all, new ProjectAttributesSource() { Id = Guid.NewGuid() });
                    ProjectAttrSourceWindow dlg = new ProjectAttrSourceWindow(ParentWindow) { ProjectAttrSourceEditorViewModel = VM };

                    if (dlg.ShowDialog() == true)
                    {
                        locker.NeedUpdate = true;
                        _prj.Add(VM.ProjectAttrSource);

                        ProjectAttributesSourceVM asrcVm = new ProjectAttributesSourceVM(new ProjectAttrReader(VM.ProjectAttrSource));
                        AllSources.Add(asrcVm);
                        _sourcesChanged = true;

                        // A new source is selected automatically only when nothing is selected
                        // yet. With unsaved mapping edits the user must first agree to lose them,
                        // and answering No leaves the new source unselected.
                        if(SelectedSource == null)
                        {
                            if (!HaveMappingChanges || Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.Yes)
                            {
                                DoSelectSource(asrcVm, false);
                            }
                        }

                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                    }
                }
            }
        }

        /// <summary>
        /// The selection must also be one of AllSources, so a selected item outside this list
        /// cannot be edited here.
        /// </summary>
        public bool EditCmdCanExecute(object parameter)
        {
            return EnableEdit && !ReadOnlyModel && SelectedSource != null && AllSources.Contains(SelectedSource);
        }

        public void EditCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                ProjectAttrSourceEditorViewModel VM = new ProjectAttrSourceEditorViewModel(AllSources, SelectedSource.AttrSource as ProjectAttributesSource);
                ProjectAttrSourceWindow dlg = new ProjectAttrSourceWindow(ParentWindow) { ProjectAttrSourceEditorViewModel = VM };

                if (dlg.ShowDialog() == true)
                {
                    if (VM.SourceWasChanged)
                    {
                        // Declining the warning returns before anything is invalidated, so the
                        // current mapping, the selection and _sourcesChanged stay as they were.
                        if (HaveMappingChanges && Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
                        {
                            return;
                        }

                        _sourcesChanged = true;
                        // Cached attributes are dropped first so that reselecting the same source
                        // works from the edited definition.
                        SelectedSource.InvalidateAttributes();
                        DoSelectSource(SelectedSource, true);
                    }

                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                }
            }
        }

        public bool DeleteCmdCanExecute(object parameter)
        {
            // Count > 1 keeps at least one source: with two sources one can be deleted, after
            // which the command disables itself.
            return EnableEdit && !ReadOnlyModel && SelectedSource != null && AllSources.Count > 1;
        }

        public void DeleteCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (ProjectLocker locker = new ProjectLocker(_prjDoc))
                {
                    if (SelectedSource == null)
                        return;

                    if (HaveMappingChanges && Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLostDel, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
                    {
                        return;
                    }

                    // Check for other mapping with depends from this source
                    List<Mapping> dependedMappings = _prj.Mappings.Where(m => m.Id != _mapping.Id && m.Source == SelectedSource.Name).ToList();
                    // The current mapping is excluded by Id because the warning above already
                    // covers it.
                    if (dependedMappings.Any())
                    {
                        // Puts one name per line, each as a space plus a quoted name: mappings A
                        // and B become  'A' and  'B' on separate lines.
                        string dependedMappingsStr = string.Join("\n", dependedMappings.Select(item => " '" + item.Name + "'"));
                        if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.Mappings0WillbeInvalidDel, dependedMappingsStr),
                            LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
                        {
                            return;
                        }

                        // Confirmed dependents are removed from the project together with the
                        // source.
                        dependedMappings.ForEach(m => _prj.Remove(m));
                    }

                    // NeedUpdate is set only after removal, so each early return above leaves the
                    // locker unflagged.
                    _prj.Remove(SelectedSource.AttrSource as ProjectAttributesSource);
                    AllSources.Remove(SelectedSource);

                    _sourcesChanged = true;
                    locker.NeedUpdate = true;

                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveChanges));

                    // The source count and the selection may have changed, so Delete (which needs
                    // more than one source) and Edit re-check their availability.
                    DeleteCmd.RaiseCanExecuteChanged();
                    EditCmd.RaiseCanExecuteChanged();
                }
            }
        }

        #endregion override

        private void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs eventArgs)
        {
            if (sender == this)
            {
                if (eventArgs.PropertyName == "SelectedSource")
                {
                    AddCmd.RaiseCanExecuteChanged();
                    EditCmd.RaiseCanExecuteChanged();
                    DeleteCmd.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Changes to the source list count as changes even when the mapping itself is untouched.
        /// </summary>
        public override bool HaveChanges => base.HaveChanges || _sourcesChanged;

        #endregion Methods
    }
}
