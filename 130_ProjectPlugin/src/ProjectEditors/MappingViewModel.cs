/*
 * Edits one saved Mapping that pairs attributes of a Revit Document with attributes of a Project,
 * in the direction given by Mapping.Type. The constructor fills the source list and target list,
 * then rebuilds the editable rows from the saved Map or preselects defaults for a new mapping.
 * Changing SelectedSource or SelectedTarget resets the shared _mappingItems and AttributesNotSet
 * state. The MappingItems getter then rebuilds the rows on a background task. AttributesNotSet is
 * one collection shared by every row as its choice list, and UpdateToObject must be called to copy
 * the edited rows back into the Mapping.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using DmsInterfaces;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Editors;
using ZalteRenPresentation.Messages;
using DmsApi.Interfaces;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using ZalteRenPresentation.Mappings;
using System.Windows;
using System.Windows.Controls;

namespace ProjectPlugin.ProjectEditors
{
    public class MappingViewModel : PropertyObservable
    {
        /// <summary>
        /// The Mapping is edited in place: Name and Description write through at once, while the
        /// map dictionaries and the source and target names change only in UpdateToObject.
        /// </summary>
        protected Mapping _mapping;
        protected Project _prj;
        private Document _doc;
        /// <summary>
        /// When set, every read of MappingItems refreshes this grid's items.
        /// </summary>
        internal DataGrid _grid;

        private IAttributeSource _selectedSource;
        private bool _mappingIsLoading;
        /// <summary>
        /// Null means the rows have not been built for the current source, and the next
        /// MappingItems read rebuilds them.
        /// </summary>
        protected List<MappingItem> _mappingItems;
        /// <summary>
        /// Filled once by the Targets getter and reused afterwards.
        /// </summary>
        private List<IAttributeSource> _targets;
        private IAttributeSource _selectedTarget;

        public MappingViewModel(Document doc, Project prj, Mapping m)
        {
            // prepopulate sources
            _mapping = m;
            _doc = doc;
            _prj = prj;
            CanChangeSource = true;
            List<IAttributeSource> raw = new List<IAttributeSource>();
            // Project-to-document mappings wrap each project source in ProjectAttributesSourceVM,
            // while document sources are used as they are; a null document or project leaves the
            // list empty.
            if (m.Type == MappingType.ProjectFromDocument)
            {
                if ( null != doc )
                    raw = AttrHelper.GetAttributeSources(doc);
                AllSources = new ObservableCollection<IAttributeSource>(raw);
            }
            else if (m.Type == MappingType.DocumentFromProject)
            {
                if (null != prj)
                    raw = PwAttrHelper.GetProjectAttributeSources(prj);
                AllSources = new ObservableCollection<IAttributeSource>(raw.Select(e=>new ProjectAttributesSourceVM(e)));
            }
            // NullAttribute.Instance is kept as the first entry and stands for "no target".
            // PopulateMapping restores it whenever it rebuilds the list.
            AttributesNotSet = new ObservableCollection<IAttribute>();
            AttributesNotSet.Add(NullAttribute.Instance);
            // This goes through the setter, so PopulateMapping fills AttributesNotSet with the
            // matched target's attributes. No prompt can appear because no target is selected yet;
            // if no target name matches, only the null entry remains.
            SelectedTarget = Targets.FirstOrDefault(e => e.Name == _mapping.Target);

            if ( String.IsNullOrEmpty( _mapping.Source))
            {
                // For a new DocumentFromProject mapping no source is preselected, but a target is
                // picked automatically when exactly one exists.
                if ( m.Type != MappingType.DocumentFromProject)
                    SelectedSource = AllSources.FirstOrDefault();
                if (m.Type == MappingType.DocumentFromProject && null == SelectedTarget && Targets.Count == 1)
                    SelectedTarget = Targets.First();

            }
            else
            {
                // Assigns the field rather than the property, so DoSelectSource does not run and
                // the saved rows are not discarded.
                _selectedSource = AllSources.FirstOrDefault(e => e.Name == _mapping.Source);
                if (!String.IsNullOrEmpty(m.Target))
                {
                    // The saved target name was not found among Targets, for example because no
                    // document is open and Targets is empty. The code falls back to the first
                    // target, and with none it switches to read-only mode.
                    if (m.Type == MappingType.DocumentFromProject && null == SelectedTarget)
                    {
                        SelectedTarget = Targets.FirstOrDefault();
                        if (null == SelectedTarget)
                        {
                            ReadOnlyModel = true;
                            // In read-only mode each saved target name becomes a ReadOnlyAttribute
                            // in the choice list, so the rows below can still show their saved
                            // targets.
                            foreach (var item in _mapping.Map)
                            {
                                string dispName;
                                if (!m.TargetDisplayNames.TryGetValue(item.Value, out dispName))
                                    dispName = "";
                                AttributesNotSet.Add(
                                    new ReadOnlyAttribute()
                                    {
                                        Name = item.Value,
                                        DisplayName = dispName
                                    }
                                    );
                            }
                        }
                    }
                    // Each Map entry is source name to target name. Its target is looked up by
                    // name in AttributesNotSet, skipping the null entry, so a name with no match
                    // leaves Target null.
                    _mappingItems = new List<MappingItem>();
                    foreach (var param in _mapping.Map)
                    {
                        string sourceType;
                        string targetType;
                        string srcDispName;

                        _mapping.SourcePropertyTypes.TryGetValue(param.Key, out sourceType);
                        _mapping.TargetPropertyTypes.TryGetValue(param.Value, out targetType);
                        _mapping.SourceDisplayNames.TryGetValue(param.Key, out srcDispName);
                        _mappingItems.Add(new MappingItem()
                        {
                            SourceName = param.Key,
                            SourceType = sourceType,
                            TargetType = targetType,
                            SourceDisplayName = srcDispName,
                            AvailableAttributes = AttributesNotSet,
                            Target = AttributesNotSet.FirstOrDefault(attr =>
                                NullAttribute.Instance != attr
                                && attr.Name == param.Value)
                        });
                    }

                    // Only a mapping loaded with both a saved source and target locks the source.
                    CanChangeSource = false;
                }

            }
        }

        public Window ParentWindow { get; set; }

        public bool ReadOnlyModel { get; set; }

        public bool EnableEdit
        {
            get
            {
                return !ReadOnlyModel;
            }
        }

        /// <summary>
        /// Text is returned only when no document is open. It names the document as target or
        /// source according to the mapping direction.
        /// </summary>
        public string WarningText
        {
            get
            {
                if (null == _doc)
                {
                    if (_mapping.Type == MappingType.DocumentFromProject)
                        return LocalizedStrings.MappingViewModel_WarningText_No_Document_is_opened_to_be_used_as_target_for_mapping;
                    else if (_mapping.Type == MappingType.ProjectFromDocument)
                        return LocalizedStrings.MappingViewModel_WarningText_No_Document_is_opened_to_be_used_as_source_for_mapping;
                }
                return "";
            }
        }

        /// <summary>
        /// Project-to-document mappings warn whenever WarningText is set. Document-to-project
        /// mappings warn only while no rows exist, and all other mapping types never warn.
        /// </summary>
        public bool HaveWarning
        {
            get
            {
                if (_mapping.Type == MappingType.DocumentFromProject)
                    return !String.IsNullOrEmpty(this.WarningText);
                else if (_mapping.Type == MappingType.ProjectFromDocument
                    && (null == MappingItems || MappingItems.Count == 0))
                    return !String.IsNullOrEmpty(this.WarningText);
                return false;
            }
        }


        /// <summary>
        /// Does nothing in read-only mode. Otherwise all four dictionaries are replaced, so entries
        /// for rows that no longer exist are dropped.
        /// </summary>
        public void UpdateToObject()
        {
            if (ReadOnlyModel)
                return;

            _mapping.Map = new Dictionary<string, string>();
            _mapping.TargetPropertyTypes = new Dictionary<string, string>();
            _mapping.SourcePropertyTypes = new Dictionary<string, string>();
            _mapping.SourceDisplayNames = new Dictionary<string, string>();

            if (null != _mappingItems)
                foreach (var item in _mappingItems)
                {
                    // SourceName is the key, so each row needs a distinct one. A row without a
                    // target is stored with an empty target name.
                    _mapping.Map.Add(item.SourceName, item.Target != null ? item.Target.Name : "");
                    if (!String.IsNullOrEmpty(item.SourceType))
                        _mapping.SourcePropertyTypes.Add(item.SourceName, item.SourceType);
                    if (!String.IsNullOrEmpty(item.SourceDisplayName))
                        _mapping.SourceDisplayNames.Add(item.SourceName, item.SourceDisplayName);
                    if (null != item.Target)
                    {
                        // Target types are keyed by the target attribute name, not the source
                        // name.
                        if (!String.IsNullOrEmpty(item.TargetType))
                            _mapping.TargetPropertyTypes.Add(item.Target.Name, item.TargetType);
                    }
                }

            // An unset selection is stored as an empty string, which the constructor treats as no
            // saved source.
            _mapping.Target = SelectedTarget != null ? SelectedTarget.Name : "";
            _mapping.Source = SelectedSource != null ? SelectedSource.Name : "";
        }

        public string Name
        {
            get
            {
                return _mapping.Name;
            }
            set
            {
                _mapping.Name = value;
                // An empty name blocks saving, so CanSaveChanges is re-announced.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            }
        }

        public string Description
        {
            get
            {
                return _mapping.Description;
            }
            set
            {
                _mapping.Description = value;
            }
        }

        public ObservableCollection<IAttributeSource> AllSources { get; set; }

        public IAttributeSource SelectedSource
        {
            get
            {
                return _selectedSource;
            }
            set
            {
                if (value == _selectedSource)
                    return;
                // Asks only when replacing an existing source while at least one row has a target.
                // Answering No throws, leaving _selectedSource unchanged.
                if (null != _selectedSource && HaveMappingChanges)
                {
                    if (MessageBoxResult.No == Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo, MessageBoxImage.Warning))
                        throw new ArgumentException("SelectedSource is cancelled");
                }

                DoSelectSource(value, false);
            }
        }

        protected void DoSelectSource(IAttributeSource newSource, bool forceReload = false)
        {
            _selectedSource = newSource;
            // Clearing _mappingItems makes the next MappingItems read rebuild the rows for the new
            // source.
            MappingIsLoading = false;
            _mappingItems = null;
            // Reassigning the current value runs the setter, which rebuilds AttributesNotSet.
            // _mappingItems was just cleared, so HaveMappingChanges is false and no prompt
            // appears.
            SelectedTarget = SelectedTarget;
            // With _mappingItems already null, the forced reload only resets AttributesNotSet a
            // second time.
            if ( forceReload )
                PopulateMapping();
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedSource));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MappingItems));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DenySourceNameChange));
            UpdateCommandsState();
        }

        /// <summary>
        /// Empty hook that derived editors override to refresh their commands after the source
        /// changes.
        /// </summary>
        protected virtual void UpdateCommandsState()
        {
        }

        public bool MappingIsLoading
        {
            get
            {
                return _mappingIsLoading;
            }
            set
            {
                if (value != _mappingIsLoading)
                {
                    _mappingIsLoading = value;
                    OnPropertyChanged(ZalteRenPresentation.PropertySupport.ExtractPropertyName(() => MappingIsLoading));
                    OnPropertyChanged(ZalteRenPresentation.PropertySupport.ExtractPropertyName(() => MappingIsReady));
                    OnPropertyChanged(ZalteRenPresentation.PropertySupport.ExtractPropertyName(() => CanSaveChanges));
                }
            }
        }

        public bool MappingIsReady
        {
            get
            {
                return !MappingIsLoading;
            }
        }

        public List<MappingItem> MappingItems
        {
            get
            {
                // A null result counts as "no rows" for HaveWarning.
                if ( null == SelectedSource && null == _mappingItems)
                    return null;
                if (null == _mappingItems)
                {
                    // The empty placeholder is returned at once while the task builds one row per
                    // source attribute. Until the task finishes, HaveChanges is false and saving
                    // stays disabled.
                    _mappingItems = new List<MappingItem>();
                    var source = SelectedSource;
                    var placeholder = _mappingItems;

                    if ( null != source )
                        Task.Factory.StartNew(()=>
                        {
                            MappingIsLoading = true;
                            var items = new List<MappingItem>();
                            foreach( var attr in source.Attributes)
                            {
                                items.Add(new MappingItem()
                                {
                                    SourceName = attr.Name,
                                    SourceType = attr.AttributeType,
                                    SourceDisplayName = attr.DisplayName,
                                    Target = null,
                                    TargetType = null,
                                    AvailableAttributes = AttributesNotSet
                                });
                            }
                            // The result is published only if _mappingItems still holds this
                            // placeholder. Example: if source A is picked and then B before A's
                            // task ends, B's read installs a new placeholder, so A's swap fails
                            // and its rows are dropped.
                            if (ReferenceEquals(Interlocked.CompareExchange(ref _mappingItems, items, placeholder), placeholder))
                            {
                                OnPropertyChanged(ZalteRenPresentation.PropertySupport.ExtractPropertyName(() => MappingItems));
                                MappingIsLoading = false;
                            }
                        });
                }
                if ( null != _grid)
                    _grid.Items.Refresh();
                return _mappingItems;
            }
        }

        public List<IAttributeSource> Targets
        {
            get
            {
                // Document-to-project targets come from the document, or are an empty list when
                // none is open. Project-to-document targets come from the active DMS connection's
                // environment.
                if (null == _targets)
                {
                    if (_mapping.Type == MappingType.ProjectFromDocument)
                        _targets = ZalteRenPresentation.Mappings.PwAttrHelper.GetEnvironmentAttributeSources(Dms.Provider.ActiveConnection);
                    else if (_mapping.Type == MappingType.DocumentFromProject)
                        _targets = null != _doc ? AttrHelper.GetAttributeSources(_doc,false, true) : new List<IAttributeSource>();
                }
                return _targets;
            }
        }

        private void PopulateMapping()
        {
            // Clears the chosen target on every existing row before the choice list is replaced.
            if (null != _mappingItems)
                MappingItems.ForEach(mi=>mi.ResetMapping());
            // The list is rebuilt in place rather than replaced, because each row's
            // AvailableAttributes points to this same collection.
            AttributesNotSet.Clear();
            AttributesNotSet.Add(NullAttribute.Instance);
            if (null != _selectedTarget)
            {
                foreach (IAttribute attr in _selectedTarget.Attributes)
                    AttributesNotSet.Add(attr);
            }
        }

        public IAttributeSource SelectedTarget
        {
            get
            {
                return _selectedTarget;
            }
            set
            {
                // Asks only when switching away from an existing target while any row is mapped.
                // Unlike SelectedSource, assigning the current value still runs PopulateMapping,
                // which DoSelectSource relies on.
                if (_selectedTarget != null && _selectedTarget != value && HaveMappingChanges)
                {
                    if (MessageBoxResult.No == ZalteRenPresentation.Messages.Ump.Provider.MsgBox( LocalizedStrings.MappingWillBeLostTrg, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo, MessageBoxImage.Warning))
                        throw new ArgumentException("SelectedTarget is cancelled");
                }
                _selectedTarget = value;
                PopulateMapping();
                OnPropertyChanged(ZalteRenPresentation.PropertySupport.ExtractPropertyName(() => CanSaveChanges));
            }
        }

        public bool HaveMappingChanges
        {
            get
            {
                // True once at least one row has a target chosen.
                return _mappingItems != null && _mappingItems.Any(itm => null != itm.Target);
            }
        }

        public virtual bool HaveChanges
        {
            get
            {
                // True for any rows at all, even a freshly loaded list with no targets chosen.
                return _mappingItems != null && _mappingItems.Any();
            }
        }

        public bool CanChangeSource { get; set; }

        protected bool SaveChangesDenied
        {
            get
            {
                // Saving needs a name, an editable model, and both a source and a target selected.
                return string.IsNullOrEmpty(Name)
                    || ReadOnlyModel
                    || null == SelectedTarget
                    || null == SelectedSource;
            }
        }

        public virtual bool CanSaveChanges
        {
            get
            {
                // Example: name "A", source and target selected, not read-only and the rows loaded
                // gives true. While rows are still loading, the empty placeholder makes it false.
                return !SaveChangesDenied
                    && HaveChanges;
            }
        }

        public bool DenySourceNameChange
        {
            get
            {
                // The source name is locked as soon as any source is selected.
                return null != SelectedSource;
            }
        }

        /// <summary>
        /// Single instance shared with every row as its choice list, so replacing this property
        /// would detach the existing rows.
        /// </summary>
        public ObservableCollection<IAttribute> AttributesNotSet { get; set; }
    }


}
