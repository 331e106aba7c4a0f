/*
 * Edits a project mapping and also lets the user add, edit and delete project attribute sources on
 * top of the shared mapping view model. Each command opens ProjectAttrSourceWindow over a
 * ProjectAttrSourceEditorViewModel. It then applies the result to the project in _prj and to
 * AllSources, asking first when unsaved mapping edits would be lost. Any change to the set of
 * sources sets _sourcesChanged, which HaveChanges folds into the base flag. Each accepted action
 * raises CanSaveChanges so bound controls re-read it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

using Autodesk.Revit.DB;

using ZalteRen;

using ZalteRenPresentation;
using ZalteRenPresentation.Editors;
using ZalteRenPresentation.Mappings;
using ZalteRenPresentation.Messages;
using System.Windows;
using System.IO;

namespace ProjectPlugin.ProjectEditors
{
    public class ProjectMappingViewModel : MappingViewModel
    {
        public ProjectMappingViewModel(Document doc, Project prj, Mapping m)
          : base(doc, prj, m)
        {
            this.AddCmd = new RelayCommand(AddCmdCanExecute, AddCmdExecute);
            this.EditCmd = new RelayCommand(EditCmdCanExecute, EditCmdExecute);
            this.DeleteCmd = new RelayCommand(DeleteCmdCanExecute, DeleteCmdExecute);

            this._sourcesChanged = false;
        }
        /// <summary>
        /// Set by add, edit and delete once the sources themselves change, and never reset
        /// afterwards, so it stays true for the life of this view model.
        /// </summary>
        private bool _sourcesChanged = false;

        private string _thisAssembly;

        private RelayCommand _Add;
        private RelayCommand _Edit;
        private RelayCommand _Del;

        #region Properties
        public RelayCommand AddCmd
        {
            get { return _Add; }
            set { _Add = value; }
        }

        public RelayCommand EditCmd
        {
            get { return _Edit; }
            set { _Edit = value; }
        }

        public RelayCommand DeleteCmd
        {
            get { return _Del; }
            set { _Del = value; }
        }

        public string ThisAsembly
        {
            get
            {
                if (null == _thisAssembly)
                {
                    // Далее мы будем подгружать ресурсы, т.к. загрузка произойдет из контекста
                    // команды ИмяКоманды - поэтому нужно Assembly.GetExecutingAssembly().Location
                    string assemblyPath = Assembly.GetExecutingAssembly().Location;
                    // Keeps only the file name without folder and extension, e.g. a path ending in
                    // Foo.dll gives Foo; it is computed once and cached.
                    _thisAssembly = Path.GetFileNameWithoutExtension(assemblyPath);
                }

                return _thisAssembly;
            }
        }

        public string AddImage
        {
            get { return string.Format("pack://application:,,,/{0};component/Images/Commands/Add_16.png", ThisAsembly); }
        }

        public string EditImage
        {
            get { return string.Format("pack://application:,,,/{0};component/Images/Commands/Edit_16.png", ThisAsembly); }
        }

        public string RemoveImage
        {
            get { return string.Format("pack://application:,,,/{0};component/Images/Commands/Delete_16.png", ThisAsembly); }
        }

        #endregion

        #region Commands handlers
        public bool AddCmdCanExecute(object parameter)
        {
            return EnableEdit && !ReadOnlyModel;
        }

        public void AddCmdExecute(object parameter)
        {
            using (ScopesLogger sl = new ScopesLogger())
            {
                var allsources = this.AllSources;

                var ps = new ProjectAttributesSource();
                // The new source gets a fresh Guid before the dialog sees it. It joins the project
                // only if the dialog returns true, so cancelling leaves the project untouched.
                ps.Id = Guid.NewGuid();

                var psvm = new ProjectAttrSourceEditorViewModel(allsources, ps);
                var dlg = new ProjectAttrSourceWindow(this.ParentWindow)
                {
                    ProjectAttrSourceEditorViewModel = psvm
                };

                var ret = dlg.ShowDialog();
                if (ret.HasValue && ret.Value)
                {
                    // The accepted source goes into the project and, wrapped in a reader and view
                    // model, into AllSources, so it is listed even if the user declines to switch
                    // to it below.
                    this._prj.Add(psvm.ProjectAttrSource);

                    ProjectAttrReader par = new ProjectAttrReader(psvm.ProjectAttrSource);
                    var vm = new ProjectAttributesSourceVM(par);
                    this.AllSources.Add(vm);
                    _sourcesChanged = true;

                    // Because && binds tighter than ||, this selects the new source when there are
                    // no unsaved mapping edits, or when there are and the user answers Yes. On No
                    // the source stays added but the current selection and its edits are kept.
                    if (HaveMappingChanges == false ||
                        HaveMappingChanges && 
                          Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost,
                                              LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                                              MessageBoxButton.YesNo, 
                                              MessageBoxImage.Warning) == MessageBoxResult.Yes)
                    {
                        DoSelectSource(vm, false);
                    }

                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CanSaveChanges));
                }
            }
        }

        public bool EditCmdCanExecute(object parameter)
        {
            // Needs a selected source, because the handler dereferences SelectedSource without
            // checking it.
            return EnableEdit && !ReadOnlyModel && null != SelectedSource;
        }

        public void EditCmdExecute(object parameter)
        {
            using (ScopesLogger sl = new ScopesLogger())
            {
                // The selected source's own object goes to the editor; the as-cast yields null if
                // it is not a ProjectAttributesSource.
                var psvm = new ProjectAttrSourceEditorViewModel(AllSources, SelectedSource.AttrSource as ProjectAttributesSource);
                var dlg = new ProjectAttrSourceWindow(this.ParentWindow)
                {
                    ProjectAttrSourceEditorViewModel = psvm
                };

                var ret = dlg.ShowDialog();
                if (ret.HasValue && ret.Value)
                {
                    // The question comes after the dialog closed with OK; answering No returns
                    // before the change flag, the reselection and the CanSaveChanges notification.
                    if (HaveMappingChanges && Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost,
                                                                  LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, 
                                                                  MessageBoxButton.YesNo,
                                                                  MessageBoxImage.Warning) == MessageBoxResult.No)
                    {
                        return;
                    }

                    // Only a real change marks the sources dirty; the selected source's attributes
                    // are invalidated and the source is then selected again, passing true where
                    // adding passes false.
                    if (psvm.SourceWasChanged)
                    {
                        _sourcesChanged = true;
                        SelectedSource.InvalidateAttributes();
                        DoSelectSource(SelectedSource, true);
                    }

                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CanSaveChanges));
                }
            }
        }

        public bool DeleteCmdCanExecute(object parameter)
        {
            // Requires at least two sources: with two, delete is enabled, and after one is removed
            // the count is 1 and the command turns off.
            return EnableEdit && !ReadOnlyModel && null != SelectedSource && 1 < AllSources.Count;
        }

        public void DeleteCmdExecute(object parameter)
        {
            using (ScopesLogger sl = new ScopesLogger())
            {
                if (null == SelectedSource)
                    return;

                if (HaveMappingChanges && Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLostDel,
                                                              LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, 
                                                              MessageBoxButton.YesNo, 
                                                              MessageBoxImage.Warning) == MessageBoxResult.No)
                {
                    return;
                }

                // Other mappings of the project that name the selected source, excluding the
                // mapping being edited (matched by Id).
                var msl = _prj.Mappings.Where(m => m.Id != _mapping.Id && m.Source == SelectedSource.Name).ToList();
                if (msl.Any())
                {
                    // One quoted name per line for the message, e.g. mappings A and B give 'A' and
                    // 'B' on two lines, each led by a space.
                    string s = string.Join("\n", msl.Select(item => String.Format(" '{0}'", item.Name)));
                    if (Ump.Provider.MsgBox(String.Format(LocalizedStrings.Mappings0WillbeInvalidDel, s),
                                            LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, 
                                            MessageBoxButton.YesNo, 
                                            MessageBoxImage.Warning) == MessageBoxResult.No)
                    {
                        return;
                    }

                    // Once the user agrees, the dependent mappings are removed together with the
                    // source; answering No leaves everything unchanged.
                    msl.ForEach(m => _prj.Remove(m));
                }

                _prj.Remove(SelectedSource.AttrSource as ProjectAttributesSource);
                AllSources.Remove(SelectedSource);
                _sourcesChanged = true;

                // FirstOrDefault gives null if no source is left.
                this.SelectedSource = AllSources.FirstOrDefault();

                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CanSaveChanges));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.HaveChanges));

                // Removal lowers AllSources.Count, which the delete rule depends on, so its state
                // is re-evaluated here.
                DeleteCmd.RaiseCanExecuteChanged();
            }
        }
        #endregion


        /// <summary>
        /// The null checks let this run while the commands are still unassigned. A base constructor
        /// runs before this constructor's body, so a call made from there would see null.
        /// </summary>
        protected override void UpdateCommandsState()
        {
            if (null != AddCmd)
                AddCmd.RaiseCanExecuteChanged();
            if (null != EditCmd)
                EditCmd.RaiseCanExecuteChanged();
            if (null != DeleteCmd)
                DeleteCmd.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Edits to the set of sources count as unsaved changes even when the mapping itself is
        /// untouched.
        /// </summary>
        public override bool HaveChanges
        {
            get
            {
                return base.HaveChanges || _sourcesChanged;
            }
        }
    }
}
