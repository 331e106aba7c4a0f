/*
 * Edits a single `Mapping` between attribute sources, either from document sources to environment
 * targets or from project sources to document targets. `ReInit` fills `AllSources` and the target
 * selection, and for a saved mapping it rebuilds the rows from the stored dictionaries. Selecting
 * a source drops the rows, and `MappingItems` then rebuilds them lazily on a background task.
 * Selecting a target refills `AttributesNotSet`, the pool shared by every row. `UpdateToObject`
 * writes the rows and selections back into the mapping. Both selection setters prompt before
 * discarding mapped targets and throw `ArgumentException` when the user declines.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Autodesk.Revit.DB;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using System.Windows.Controls;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Mappings;
using ProjectPlugin.Utils;
using SolriLia;
using Window = System.Windows.Window;
using DmsApi.Interfaces;

namespace ProjectPlugin.ProjectEditors
{
    internal class MappingViewModel : PropertyObservable
    {
        protected Mapping _mapping;
        protected Project _prj;
        protected ProjectDocument _prjDoc;
        protected Document _doc;
        internal DataGrid _grid;

        /// <summary>
        /// Rebuilds state from `_mapping`. It returns true only when the document or project needed
        /// to list sources was present, and it also returns true on the early path for a mapping
        /// with no saved source.
        /// </summary>
        protected bool ReInit()
        {
            var ret = false;
            _selectedSource = null;
            var sourcesAbs = new List<IAttributeSource>();
            if (AllSources == null)
                AllSources = new ObservableCollection<IAttributeSource>();
            else
                AllSources.Clear();
            if (_mapping.Type == MappingType.DocumentToEnvironment)
            {
                if (_doc != null)
                {
                    sourcesAbs = AttrHelper.GetAttributeSources(_doc, false, false);
                    ret = true;
                }
                foreach (var abs in sourcesAbs)
                    AllSources.Add(abs);
            }
            else if (_mapping.Type == MappingType.EnvToProject)
            {
                if (_prj != null)
                {
                    sourcesAbs = PwAttrHelper.GetProjectAttributeSources(_prj, false);
                    ret = true;
                }
                foreach (var abs in sourcesAbs)
                    AllSources.Add(abs);
            }
            // Nulling the field first makes the setter see no previous target, so no "mapping will
            // be lost" prompt appears; the setter still refills `AttributesNotSet`.
            _selectedTarget = null;
            SelectedTarget = Targets.FirstOrDefault(e => e.Name == _mapping.Target);

            // With no saved source the mapping is new: a non-`EnvToProject` mapping preselects the
            // first source, and an `EnvToProject` mapping with exactly one target and no saved
            // match auto-selects that target.
            if (string.IsNullOrEmpty(_mapping.Source))
            {
                if (_mapping.Type != MappingType.EnvToProject)
                    SelectedSource = AllSources.FirstOrDefault();
                if (_mapping.Type == MappingType.EnvToProject && SelectedTarget == null && Targets.Count == 1)
                {
                    SelectedTarget = Targets.First();
                }
                return true;
            }

            // Sets the field directly, bypassing `DoSelectSource`, so the rows are not reset and
            // the background build is not triggered.
            _selectedSource = AllSources.FirstOrDefault(e => e.Name == _mapping.Source);
            if (!string.IsNullOrEmpty(_mapping.Target))
            {
                if (_mapping.Type == MappingType.EnvToProject && SelectedTarget == null)
                {
                    // For `EnvToProject`, a saved target name that does not match is replaced by
                    // the first available target.
                    SelectedTarget = Targets.FirstOrDefault();
                    // With no target source at all, the model turns read-only and fills the pool
                    // with the saved target names, using an empty display name where none was
                    // stored, so the stored mapping can still be shown.
                    if (SelectedTarget == null)
                    {
                        ReadOnlyModel = true;
                        foreach (var map in _mapping.Map)
                        {
                            if (!_mapping.TargetDisplayNames.TryGetValue(map.Value, out string displayName))
                            {
                                displayName = "";
                            }

                            AttributesNotSet.Add(new ReadOnlyAttribute()
                            { Name = map.Value, DisplayName = displayName });
                        }
                    }
                }
                SavedAttributeSourceName = _mapping.Source;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SavedAttributeSourceName));
                // Builds rows from the saved map instead of from the source's attributes. Each
                // row's target is looked up by name in the pool, excluding the sentinel. A name
                // not in the pool leaves the row unmapped. Because each match is removed from the
                // pool, a second row saved with the same target name also ends up unmapped.
                _mappingItems = new List<MappingItem>();
                foreach (var param in _mapping.Map)
                {
                    _mapping.SourcePropertyTypes.TryGetValue(param.Key, out string sType);
                    _mapping.TargetPropertyTypes.TryGetValue(param.Value, out string targetType);
                    _mapping.SourceDisplayNames.TryGetValue(param.Key, out string displayName);

                    _mappingItems.Add(
                        new MappingItem
                        {
                            SourceName = param.Key,
                            SourceType = sType,
                            TargetType = targetType,
                            SourceDisplayName = displayName,
                            AvailableAttributes = AttributesNotSet,
                            Target =
                                AttributesNotSet.FirstOrDefault(
                                    attr => !ReferenceEquals(NullAttribute.Instance, attr) &&
                                            attr.Name == param.Value)
                        });
                }

                // A loaded saved mapping cannot have its source changed.
                CanChangeSource = false;
            }
            return ret;
        }

        public MappingViewModel(
            Document doc,
            ProjectDocument prj,
            Mapping m)
        {
            this._mapping = m;
            this._doc = doc;
            this._prj = prj.Project;
            this._prjDoc = prj;

            // The pool must exist, with the sentinel first, before `ReInit`, which fills it and
            // hands it to every row.
            AttributesNotSet = new ObservableCollection<IAttribute> { NullAttribute.Instance };

            CanChangeSource = true;
            ReInit();
        }

        public Window ParentWindow { get; set; }

        public bool ReadOnlyModel { get; set; }

        public bool EnableEdit => !ReadOnlyModel;

        /// <summary>
        /// With no document, the warning depends on the mapping type. With a document, only
        /// `EnvToProject` warns, and only when the project is missing or has no `ConnectProjectId`;
        /// otherwise the result is "".
        /// </summary>
        public string WarningText =>
            _doc == null
                ? _mapping.Type == MappingType.EnvToProject
                    ? LocalizedStrings.MappingViewModel_WarningText_No_Document_is_opened_to_be_used_as_target_for_mapping
                    : _mapping.Type == MappingType.DocumentToEnvironment
                        ? LocalizedStrings.MappingViewModel_WarningText_No_Document_is_opened_to_be_used_as_source_for_mapping
                        : ""
                : _mapping.Type == MappingType.EnvToProject && (_prj == null || string.IsNullOrEmpty(_prj.ConnectProjectId))
                    ? LocalizedStrings.MappingViewModel_WarningText_There_is_no_associated_ProjectWise_project_to_be_used_as_target_for_mapping
                    : "";

        /// <summary>
        /// `EnvToProject` shows any warning. `DocumentToEnvironment` shows one only while there are
        /// no rows. Reading `MappingItems` here can start the background row build.
        /// </summary>
        public bool HaveWarning => _mapping.Type == MappingType.EnvToProject
            ? !string.IsNullOrEmpty(WarningText)
            : _mapping.Type == MappingType.DocumentToEnvironment && (MappingItems == null || MappingItems.Count == 0)
            && !string.IsNullOrEmpty(WarningText);

        /// <summary>
        /// Returns false without writing when another mapping of the same type and a different `Id`
        /// has the same `Name`. Read-only models return true and leave the mapping untouched.
        /// </summary>
        public bool UpdateToObject()
        {
            // update mapping before save
            if (ReadOnlyModel)
            {
                return true;
            }
            if (_prj.Mappings.Any(m => _mapping.Type == m.Type && _mapping.Id != m.Id && string.Equals(_mapping.Name, m.Name)))
            {
                Ump.Provider.MsgBox(LocalizedStrings.MappingNameAlreadyExists, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }
            // All four dictionaries are replaced, so rows that were removed leave no stale
            // entries. `Dictionary.Add` throws if two rows share a `SourceName`.
            _mapping.Map = new Dictionary<string, string>();
            _mapping.TargetPropertyTypes = new Dictionary<string, string>();
            _mapping.SourcePropertyTypes = new Dictionary<string, string>();
            _mapping.SourceDisplayNames = new Dictionary<string, string>();
            if (_mappingItems != null)
            {
                foreach (var attrmap in _mappingItems)
                {
                    // Unmapped rows are still stored, with an empty target name.
                    _mapping.Map.Add(attrmap.SourceName, attrmap.Target != null ? attrmap.Target.Name : "");
                    if (!string.IsNullOrEmpty(attrmap.SourceType))
                        _mapping.SourcePropertyTypes.Add(attrmap.SourceName, attrmap.SourceType);
                    if (!string.IsNullOrEmpty(attrmap.SourceDisplayName))
                        _mapping.SourceDisplayNames.Add(attrmap.SourceName, attrmap.SourceDisplayName);
                    if (attrmap.Target != null && !string.IsNullOrEmpty(attrmap.TargetType))
                        _mapping.TargetPropertyTypes.Add(attrmap.Target.Name, attrmap.TargetType);
                }
            }
            _mapping.Target = SelectedTarget != null ? SelectedTarget.Name : "";
            _mapping.Source = SelectedSource != null ? SelectedSource.Name : "";
            if (_mapping.Type == MappingType.EnvToProject)
            {
                // Only a `ProjectAttributesSource` supplies an object id; any other source stores
                // null.
                _mapping.SourceObjectId = SelectedSource is ProjectAttributesSource source ? source.ConnectedProjectId : null;
            }
            return true;
        }

        public string Name
        {
            get => _mapping.Name;
            set
            {
                _mapping.Name = value;
                // Raises `CanSaveChanges` because an empty name blocks saving.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            }
        }

        public string Description
        {
            get => _mapping.Description;
            set => _mapping.Description = value;
        }

        public ObservableCollection<IAttributeSource> AllSources { get; set; }

        private IAttributeSource _selectedSource;
        private bool _mappingIsLoading = false;
        public IAttributeSource SelectedSource
        {
            get => _selectedSource;
            set
            {
                // Reference comparison, so selecting the same instance again keeps the current
                // rows.
                if (ReferenceEquals(value, _selectedSource)) return;

                if (_selectedSource != null)
                {
                    if (HaveMappingChanges)
                    {
                        // `&&` binds tighter than `||`. Clearing the selection after the old
                        // source has vanished from `AllSources` cancels without a prompt; any
                        // other change asks, and a "No" answer cancels by throwing.
                        if (!AllSources.Contains(_selectedSource) && value == null
                            || Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                                MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.No)
                            throw new ArgumentException("SelectedSource is cancelled");
                    }
                }
                DoSelectSource(value);
            }
        }

        /// <summary>
        /// Drops the rows so `MappingItems` rebuilds them for the new source.
        /// </summary>
        protected void DoSelectSource(IAttributeSource newSource, bool forceReload = false)
        {
            _selectedSource = newSource;
            MappingIsLoading = false;
            _mappingItems = null;
            // Re-assigning the same target skips the prompt but runs `PopulateMapping`, refilling
            // the pool so the new rows start with every target available. `_mappingItems` is
            // already null here, so no rows are reset.
            SelectedTarget = SelectedTarget; //reset target
            if (forceReload)
                PopulateMapping();
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedSource));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingItems));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DenySourceNameChange));
        }

        public bool MappingIsLoading
        {
            get => _mappingIsLoading;
            set
            {
                // The guard avoids raising three notifications when the value does not change.
                if (value == _mappingIsLoading)
                    return;
                _mappingIsLoading = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingIsLoading));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingIsReady));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            }
        }

        public bool MappingIsReady { get => !MappingIsLoading; }

        protected List<MappingItem> _mappingItems;

        /// <summary>
        /// Has a side effect. With rows absent but a source selected, it stores an empty
        /// placeholder list and returns it at once, while a task builds the real rows from the
        /// source's attributes. Every read also refreshes `_grid`.
        /// </summary>
        public List<MappingItem> MappingItems
        {
            get
            {
                if (SelectedSource == null && _mappingItems == null)
                    return null;
                if (_mappingItems == null)
                {
                    _mappingItems = new List<MappingItem>();
                    var source = SelectedSource;
                    var placeholder = _mappingItems;
                    if (source != null)
                    {
                        var workerTask = Task.Factory.StartNew(() =>
                        {
                            MappingIsLoading = true;
                            var items = new List<MappingItem>();
                            foreach (var attr in source.Attributes)
                            {
                                items.Add(
                                    new MappingItem
                                    {
                                        SourceName = attr.Name,
                                        SourceType = attr.AttributeType,
                                        SourceDisplayName = attr.DisplayName,
                                        Target = null,
                                        TargetType = null,
                                        AvailableAttributes = AttributesNotSet
                                    }
                                );
                            }
                            // The built rows are published only if `_mappingItems` still holds
                            // this placeholder. If the source was changed meanwhile, the field was
                            // reset and the stale result is dropped. The notification is then
                            // raised from the worker task.
                            if (ReferenceEquals(Interlocked.CompareExchange(ref _mappingItems, items, placeholder), placeholder))
                            {
                                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingItems));
                                MappingIsLoading = false;
                            }
                        }
                        );
                    }
                }
                _grid?.Items.Refresh();
                return _mappingItems;
            }
        }

        protected List<IAttributeSource> _targets;
        #region AccessDenied m
        /// <summary>
        /// Cached after the first read and cleared only by writing `_targets`. For `EnvToProject`
        /// without a document it is an empty list; for any other mapping type it stays null.
        /// </summary>
        public List<IAttributeSource> Targets
        {
            get
            {
                if (_targets == null)
                {
                    if (_mapping.Type == MappingType.DocumentToEnvironment)
                    {
                        // Environment targets come from the active connection of the DMS session.
                        _targets = PwAttrHelper.GetEnvironmentAttributeSources(((ISession)Utils.Dms.Provider).ActiveConnection);
                    }
                    else if (_mapping.Type == MappingType.EnvToProject)
                    {
                        _targets = _doc != null ? AttrHelper.GetAttributeSources(_doc, false, true)
                            : new List<IAttributeSource>();
                    }
                }
                return _targets;
            }
        }

        /// <summary>
        /// Resets every row first, so each row's target goes back into the pool and raises change
        /// events. It then rebuilds the pool as the sentinel followed by the selected target's
        /// attributes, or the sentinel alone when no target is selected.
        /// </summary>
        private void PopulateMapping()
        {
            if (_mappingItems != null)
            {
                MappingItems.ForEach(mi => mi.ResetMapping());
            }
            AttributesNotSet.Clear();
            AttributesNotSet.Add(NullAttribute.Instance);

            if (_selectedTarget != null)
            {
                foreach (var attr in _selectedTarget.Attributes)
                {
                    AttributesNotSet.Add(attr);
                }
            }
        }

        private IAttributeSource _selectedTarget;
        public IAttributeSource SelectedTarget
        {
            get => _selectedTarget;
            set
            {
                // Prompts only when an existing target is replaced by a different instance and
                // some row is mapped; a "No" answer throws to cancel.
                if (_selectedTarget != null && !ReferenceEquals(_selectedTarget, value))
                {
                    if (HaveMappingChanges)
                    {
                        if (Ump.Provider.MsgBox(LocalizedStrings.MappingWillBeLostTrg, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                            MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.No)
                            throw new ArgumentException("SelectedTarget is cancelled");
                    }
                }

                // Runs even when the value is unchanged; `DoSelectSource` relies on this to refill
                // the pool.
                _selectedTarget = value;
                PopulateMapping();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            }
        }

        /// <summary>
        /// True once any row has a target chosen; this decides whether changing the selection
        /// prompts.
        /// </summary>
        public bool HaveMappingChanges => _mappingItems != null && _mappingItems.Any(itm => itm.Target != null);

        /// <summary>
        /// Any row counts as a change, mapped or not.
        /// </summary>
        public virtual bool HaveChanges => _mappingItems != null && _mappingItems.Any();
        #endregion
        public bool CanChangeSource { get; set; }

        public string SavedAttributeSourceName { get; set; }

        /// <summary>
        /// Saving needs a name, an editable model, and both a source and a target selected.
        /// </summary>
        protected bool SaveChangesDenied => string.IsNullOrEmpty(Name) || ReadOnlyModel 
            || SelectedTarget == null || SelectedSource == null;
        public virtual bool CanSaveChanges => !SaveChangesDenied && HaveChanges;

        public bool DenySourceNameChange => SelectedSource != null;

        /// <summary>
        /// Pool of targets not yet used, shared by every `MappingItem`; the `Target` setter and
        /// `PopulateMapping` modify it.
        /// </summary>
        public ObservableCollection<IAttribute> AttributesNotSet { get; set; }
    }
}
