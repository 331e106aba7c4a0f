/*
 * Adds commands for adding, editing and deleting project attribute sources to the mapping editor.
 * Each command works on the shared AllSources collection: Add and Edit open a
 * ProjectAttrSourceWindow dialog, and accepted results are written to the project and then
 * reselected through DoSelectSource. Reselecting would discard unsaved mapping edits, so when
 * HaveMappingChanges is set the user is asked first. Any change to the sources sets
 * _sourcesChanged, which is OR'ed into HaveChanges, and UpdateCommandsState refreshes the three
 * commands' enabled state.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Mappings;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.ProjectEditors
{
    public class ProjectMappingViewModel : MappingViewModel
    {
        /// <summary>
        /// Cached file name of the executing assembly, filled on the first read of ThisAsembly.
        /// </summary>
        private string _thisAssembly;
        public ProjectMappingViewModel(Autodesk.Revit.DB.Document doc, Project prj, Mapping m) : base(doc, prj, m)
        {
            AddCmd = new RelayCommand(AddCmdCanExecute, AddCmdExecute);
            EditCmd = new RelayCommand(EditCmdCanExecute, EditCmdExecute);
            DeleteCmd = new RelayCommand(DeleteCmdCanExecute, DeleteCmdExecute);
            // Starts with no source changes, so HaveChanges reflects only the base state until a
            // command alters the sources.
            _sourcesChanged = false;
        }

        private bool _sourcesChanged = false;

        public RelayCommand AddCmd { get; set; }
        public RelayCommand EditCmd { get; set; }
        public RelayCommand DeleteCmd { get; set; }

        /// <summary>
        /// Strips folder and extension from the assembly location, so a location ending in
        /// "Foo.dll" yields "Foo". The pack URIs below use it to reach images compiled into this
        /// assembly.
        /// </summary>
        public string ThisAsembly
        {
            get
            {
                if (null == _thisAssembly)
                {
                    var n = System.Reflection.Assembly.GetExecutingAssembly().Location;
                    _thisAssembly = Path.GetFileNameWithoutExtension(n);
                }
                return _thisAssembly;
            }
        }
        public string AddImage =>
            $"pack://application:,,,/{ThisAsembly};component/Images/Commands/Add_16.png";
        public string EditImage =>
            $"pack://application:,,,/{ThisAsembly};component/Images/Commands/Edit_16.png";
        public string RemoveImage =>
            $"pack://application:,,,/{ThisAsembly};component/Images/Commands/Delete_16.png";
        /// <summary>
        /// Adding needs no selected source, only an editable, non-read-only model.
        /// </summary>
        public bool AddCmdCanExecute(object parameter)
        {
            return EnableEdit && !ReadOnlyModel;
        }
        public void AddCmdExecute(object parameter)
        {
            using (var scope = new ScopesLogger())
            {
                ObservableCollection<IAttributeSource> newList = AllSources;
                // The new source gets a fresh Guid before the dialog opens, so the editor already
                // has its identity while the user fills it in.
                var prjSource = new ProjectAttributesSource() { Id = System.Guid.NewGuid() };
                var editor = new ProjectAttrSourceEditorViewModel(AllSources, prjSource);

                var win = new ProjectAttrSourceWindow(ParentWindow)
                {
                    ProjectAttrSourceEditorViewModel = editor
                };
                // ShowDialog returns a nullable bool, so only an explicit true counts as
                // acceptance.
                if (win.ShowDialog() == true)
                {
                    // The accepted source goes into the project first, then is wrapped in a reader
                    // and a view model so it can be listed in AllSources.
                    _prj.Add(editor.ProjectAttrSource);
                    var newMappingSource = new ProjectAttrReader(editor.ProjectAttrSource);

                    var vm_source = new ProjectAttributesSourceVM(newMappingSource);

                    AllSources.Add(vm_source);
                    _sourcesChanged = true;

                    // Ok defaults to true, so with no unsaved mapping edits the new source is
                    // selected at once. If the user answers No, the source stays added but the
                    // current selection and mapping are kept.
                    bool Ok = true;
                    if (HaveMappingChanges)
                    {
                        Ok = Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost,
                            LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                            System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning)
                            == System.Windows.MessageBoxResult.Yes;
                    }

                    if (Ok)
                    {
                        DoSelectSource(vm_source);
                    }
                    // Raised whatever the user answered, because the project and AllSources have
                    // already changed.
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                }
            }
        }

        public bool EditCmdCanExecute(object parameter)
        {
            // Editing needs a selected source, whose attribute source is handed to the editor.
            return EnableEdit && !ReadOnlyModel && null != SelectedSource;
        }

        public void EditCmdExecute(object parameter)
        {
            using (var scope = new ScopesLogger())
            {
                var editor = new ProjectAttrSourceEditorViewModel(AllSources, SelectedSource.AttrSource as ProjectAttributesSource);
                var win = new ProjectAttrSourceWindow(ParentWindow)
                {
                    ProjectAttrSourceEditorViewModel = editor
                };
                if (win.ShowDialog() == true)
                {
                    bool Ok = true;
                    if (HaveMappingChanges)
                    {
                        Ok = Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost,
                            LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                            System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning)
                            == System.Windows.MessageBoxResult.Yes;
                    }

                    // A No answer leaves the current mapping and the change flag untouched.
                    if (Ok)
                    {
                        if (editor.SourceWasChanged)
                        {
                            _sourcesChanged = true;
                            // Cached attributes are invalidated before reselecting, so the
                            // reselection with the true flag rebuilds from the edited source.
                            SelectedSource.InvalidateAttributes();
                            DoSelectSource(SelectedSource, true);
                        }
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                    }
                }
            }
        }

        public bool DeleteCmdCanExecute(object parameter)
        {
            // Requiring more than one source means a source always remains after a delete for the
            // reselection below.
            return EnableEdit && !ReadOnlyModel && SelectedSource != null && AllSources.Count > 1;
        }

        public void DeleteCmdExecute(object parameter)
        {
            using (var scope = new ScopesLogger())
            {
                // Execute can be called without going through CanExecute, so the selection is
                // checked again.
                if (null == SelectedSource) return;

                if (HaveMappingChanges)
                {
                    bool Ok = Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLostDel,
                        LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                        System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning)
                        == System.Windows.MessageBoxResult.Yes;
                    if (!Ok) return;
                }

                // Finds other mappings that refer to the selected source by Name, excluding the
                // mapping being edited. With mappings M1 (this one) and M2 both on source A,
                // deleting A lists only M2.
                var dependentMappings = _prj.Mappings.Where(m => m.Id != _mapping.Id
                    && m.Source == SelectedSource.Name).ToList();
                if (dependentMappings.Any())
                {
                    // Each name is quoted and put on its own line with a leading space, e.g. "
                    // 'M2'".
                    var names = string.Join("\n", dependentMappings.Select(item => $" '{item.Name}'"));
                    if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.Mappings0WillbeInvalidDel, names),
                       LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                       System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning)
                       == System.Windows.MessageBoxResult.No)
                        return;

                    // ToList above took a snapshot, so removing mappings from the project does not
                    // disturb the list being walked.
                    dependentMappings.ForEach(m => _prj.Remove(m));
                }

                // Dependent mappings are removed before their source, and a No answer to either
                // prompt returns before anything is removed.
                _prj.Remove(SelectedSource.AttrSource as ProjectAttributesSource);
                AllSources.Remove(SelectedSource);
                _sourcesChanged = true;
                // Selects the first remaining source.
                SelectedSource = AllSources.FirstOrDefault();

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                // HaveChanges now reports true through _sourcesChanged, so bindings are told.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveChanges));

                // The source count dropped, which can disable Delete when only one source is left.
                DeleteCmd.RaiseCanExecuteChanged();
            }
        }

        protected override void UpdateCommandsState()
        {
            // The commands are null until the constructor body assigns them, so the checks cover
            // calls made before that.
            if (null != AddCmd)
                AddCmd.RaiseCanExecuteChanged();
            if (null != EditCmd)
                EditCmd.RaiseCanExecuteChanged();
            if (null != DeleteCmd)
                DeleteCmd.RaiseCanExecuteChanged();
        }

        public override bool HaveChanges => base.HaveChanges || _sourcesChanged;
    }
}
