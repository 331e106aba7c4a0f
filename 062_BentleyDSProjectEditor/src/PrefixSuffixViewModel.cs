/*
 * Adds a prefix and/or suffix to the data shortcuts selected in the editor, applied to their
 * names, their source file names, or both. Each of the four inputs re-checks AddCmd, which is
 * enabled only when some affix and at least one target are chosen. Assigning
 * ProjectEditorViewModel decides once whether source files may be renamed. AddCmdExecute goes
 * through the selection and renames the documents in the DMS. It passes the new source and parent
 * data on to related shortcuts and marks their projects modified. It saves the project if files
 * were renamed, then lists what changed.
 */
using CivilDataShortcut;

using System;
using System.Linq;
using System.Collections.Generic;
using System.IO;
using System.Windows;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Класс, описывающий содержимое и поведение окна переименования DS.
    /// </summary>
    public class PrefixSuffixViewModel : PropertyObservable, IDisposable
    {
        #region Поля

        // родительское окно

        ProjectEditorViewModel _projectEditorViewModel;

        // значения префикса и постфикса

        private string _preffix;
        private string _suffix;

        // параметры переименования

        private bool _inNames;
        private bool _inFileNames;

        #endregion

        #region Конструктор

        public PrefixSuffixViewModel()
        {
            // The command is created here, before any setter runs, so UpdateCommandsState never
            // meets a null AddCmd.
            AddCmd = new RelayCommand(AddCmdCanExecute, AddCmdExecute);
        }

        #endregion

        #region Реализация IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose(bool) does no work in this class; derived classes can override it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }

        #endregion

        #region Свойства

        // ProjectEditorViewModel - модель редактора, в котором выделены DS, к которым применяется переименование

        public ProjectEditorViewModel ProjectEditorViewModel
        {
            get => _projectEditorViewModel;
            set
            {
                _projectEditorViewModel = value;

                // запрещаем переименование исходных файлов, если хотя бы один DS
                // с тем же source, что и у выбранных DS, где-либо используется
                var dss = DatashortcutExtenstions.GetDatashortcutsWithSameSource(ProjectEditorViewModel.SelectedDatashorts.Select(dsvm => dsvm.DataShortcut));
                // The value must be non-null, because the setter reads its selection at once. All
                // returns true for an empty sequence, so if no shortcut shares a source, file
                // renaming is allowed. A single related shortcut with UsageCount 2 disables it.
                // These two properties are set only here and raise no notifications.
                InFileNamesEnabled = ProjectEditorViewModel.GetViewModels(dss).All(dsvm => dsvm.UsageCount == 0);
                InFileNamesTooltipText = InFileNamesEnabled ? Localisation.ProcessSourceFileNames : Localisation.RenamingOfSourceFilesIsDenied;
            }
        }

        // кнопка Add

        public RelayCommand AddCmd { get; set; }

        // значения префикса и постфикса

        public string Preffix
        {
            get => _preffix;
            set
            {
                _preffix = value;
                UpdateCommandsState();
                // The command state is refreshed before the notification, so the button and the
                // bound field update together.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Preffix));
            }
        }

        public string Suffix
        {
            get => _suffix;
            set
            {
                _suffix = value;
                UpdateCommandsState();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Suffix));
            }
        }

        // параметры переименования

        public bool InNames
        {
            get => _inNames;
            set
            {
                _inNames = value;
                UpdateCommandsState();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => InNames));
            }
        }

        public bool InFileNames
        {
            get => _inFileNames;
            set
            {
                _inFileNames = value;
                UpdateCommandsState();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => InFileNames));
            }
        }
        public bool InFileNamesEnabled { get; set; }
        public string InFileNamesTooltipText { get; set; }


        #endregion

        #region Методы

        /// <summary>
        /// This makes controls bound to AddCmd query AddCmdCanExecute again.
        /// </summary>
        private void UpdateCommandsState()
        {
            AddCmd.RaiseCanExecuteChanged();
        }


        public void AddCmdExecute(object parameter)
        {
            // у повернутого объекта Source составлено не по Moniker
            // чтобы при переименовании source-файла в Source попал новый Moniker, нужно, в том числе, сбросить старый
            if (InFileNames) ProjectEditorViewModel.SelectedNode.ProjectModel.ResetSourceDocumentMonikers();

            // спрашиваем один раз о намерениии переименовать всем исходники
            bool? saveAnswer = null;

            // записываем сюда ds, содержание которых перезаписали
            var changedDs = new List<DataShortcut>();

            // Shortcuts are processed in order of Type. Shortcuts rewritten earlier through a
            // shared source are collected in changedDs and skip the file step later.
            foreach (var dsvm in ProjectEditorViewModel.SelectedDatashorts.OrderBy(ds=>ds.DataShortcut.Type))
            {
                // запоминаем состояние до внесения изменений
                string oldDsName = dsvm.DataShortcut.Name;
                // Path.GetFileName returns null for a null Filename, which is why the file step
                // below checks for null.
                string oldFileName = Path.GetFileName(dsvm.DataShortcut.Filename);

                // Related and child shortcuts are found before any rename, so the lookup uses the
                // old values.
                var sameSourceDatashortcuts = DatashortcutExtenstions.GetDatashortcutsWithSameSource(dsvm.DataShortcut);
                var childrenDatashortcuts = DatashortcutExtenstions.GetChildrenDatashortcut(dsvm.DataShortcut);

                if (InNames)
                {
                    // Concatenating a null affix adds nothing. For example, Preffix "A_" and a
                    // null Suffix turn "Road" into "A_Road".
                    dsvm.DataShortcut.Name = Preffix + dsvm.DataShortcut.Name + Suffix;
                }

                // если нужно - переименуем файл и "большие" имена
                var newFileName = oldFileName;
                // The affixes wrap the whole file name, extension included. For example,
                // "align.dwg" with suffix "_v2" becomes "align.dwg_v2".
                if (InFileNames && oldFileName != null) newFileName = Preffix + oldFileName + Suffix;
                // The file step runs only when the name would change and this shortcut was not
                // already rewritten through a shared source. This keeps one source file from being
                // renamed twice.
                if (oldFileName != newFileName && !changedDs.Contains(dsvm.DataShortcut))
                {
                    // The question is asked once, naming only the first shortcut that needs a file
                    // rename. The answer then applies to all later ones, and closing the dialog
                    // counts as No.
                    if (!saveAnswer.HasValue)
                    {
                        saveAnswer = (MessageBoxResult.Yes == MessageWindow.Show(new MvModel
                        {Caption = Localisation.Replace, UpperText = Localisation.DoYouWantRenameSrcFiles, DatashortcutList = new List<DataShortcut> {dsvm.DataShortcut}, Buttons = MessageBoxButton.YesNo,Image = MessageBoxImage.Question }));
                    }

                    // заменяем в файле
                    if (true == saveAnswer)
                    {
                        // SetFileName is attempted only if SetName succeeded. A failure in either
                        // one shows the error below and leaves the shortcut's path unchanged.
                        if (Dms.Provider.DocumentInfo.SetName(dsvm.DataShortcut.ReferenceODMAID, newFileName) &&   
                        Dms.Provider.DocumentInfo.SetFileName(dsvm.DataShortcut.ReferenceODMAID, newFileName))
                        {
                            // меняем в контейнере DS и в проекте
                            DatashortcutExtenstions.SetSourceFileName(dsvm.DataShortcut, Path.Combine(Path.GetDirectoryName(dsvm.DataShortcut.Filename), newFileName));

                            // формируем moniker в файле source
                            ProjectEditorViewModel.SelectedNode.ProjectModel.InvalidateMoniker(dsvm.DataShortcut.ReferenceODMAID);

                            // пишем в source

                            // перезаписываем во всех DS, которые ссылаются на source, кроме текущего
                            if(sameSourceDatashortcuts.Any())
                            {
                                // Every shortcut with the same source takes its source data from
                                // the renamed one. Adding them to changedDs makes later iterations
                                // skip the file step for them.
                                DatashortcutExtenstions.SetSourceBy(sameSourceDatashortcuts, ProjectEditorViewModel.SelectedNode.ProjectModel.Document, dsvm.DataShortcut);
                                changedDs.AddRange(sameSourceDatashortcuts);
                                ProjectEditorViewModel.UpdateAffectedModels(sameSourceDatashortcuts);
                            }
                        }
                        else
                        {
                            // This error is shown once for each shortcut that fails, and the loop
                            // goes on to the next one.
                            MessageWindow.Show( new MvModel
                            {
                                Caption = Localisation.Replace,
                                UpperText = Localisation.Cannot_change_the_file_name_for_Data_Shortcut_,
                                DatashortcutList = new List<DataShortcut> { dsvm.DataShortcut },
                                Buttons = MessageBoxButton.OK,
                                Image = MessageBoxImage.Error
                            });
                        }
                    }
                }

                // для ds, у которых нужно заменить имена в файлах или проекте
                if (oldDsName != dsvm.DataShortcut.Name || oldFileName != Path.GetFileName(dsvm.DataShortcut.Filename))
                {
                    // заменяем в контейнере
                    dsvm.UpdateModel(true);

                    // перезаписываем детей
                    if(childrenDatashortcuts.Any())
                    {
                        // Children are rewritten only when this shortcut's name or file name
                        // actually changed.
                        DatashortcutExtenstions.SetParentBy(childrenDatashortcuts, dsvm.DataShortcut);
                        ProjectEditorViewModel.UpdateAffectedModels(childrenDatashortcuts);
                    }

                    // даже, если source не трогаем, то все равно перезаписываем проект
                    dsvm.ProjectViewModel.IsModified = true;
                    // The project is marked modified even when only the name changed. changedDs
                    // can hold duplicates, which Distinct removes before the summary is shown.
                    changedDs.Add(dsvm.DataShortcut);
                }
            }

            // если исходники переименовывали, сохраняем проект
            if (true == saveAnswer) ProjectEditorViewModel.SaveProjectCmdExecute(null);

            // The project is saved first, when the user agreed to rename files. The summary
            // appears only if at least one shortcut changed.
            if (changedDs.Any())
            {
                MessageWindow.Show(new MvModel
                {
                    Caption = Localisation.Prefixes_and_Suffixes,
                    UpperText = Localisation.The_changes_were_applied_to_Data_Shortcut_s__,
                    DatashortcutList = changedDs.Distinct().ToList(),
                    Buttons = MessageBoxButton.OK,
                    Image = MessageBoxImage.Information,
                });
            }
        }

        public bool AddCmdCanExecute(object parameter)
        {
            // For example, an empty prefix, suffix "_x", InNames false and InFileNames true gives
            // true. Both affixes empty gives false whatever the targets.
            return (!string.IsNullOrEmpty(Suffix) || !string.IsNullOrEmpty(Preffix)) && (InNames || InFileNames);
        }

        #endregion
    }
}
