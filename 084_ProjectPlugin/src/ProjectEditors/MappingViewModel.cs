/*
 * Edits a Mapping that pairs attribute names from a source with attribute names from a target, for
 * either the RevitDocument or the ProjectWise mapping type. The constructor stores the document,
 * project and mapping, then ReInit fills AllSources, resolves the stored source and target by name
 * and rebuilds mapping items from the stored Map. Choosing a source discards the items, and the
 * MappingItems getter then rebuilds them on a background task. Choosing a target refills
 * AttributesNotSet, the one shared collection that every item offers as its list of target
 * choices. UpdateToObject writes the items and selections back into the mapping's dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using ProjectPlugin.Controls;
using PwdiProject;
using ProjectPlugin.Utils;
using System.ComponentModel;
using PwdiProjectPresentation.Messages;
using Autodesk.Revit.DB;
using PwdiProject;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using Autodesk.Revit.UI;
using DmsApi.Interfaces;
using PwdiProjectPresentation;
using ProjectPlugin.Controls;
using PwdiProjectPresentation.Mappings;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
namespace ProjectPlugin.ProjectEditors
{
    public class MappingViewModel : PropertyObservable
	{
        protected Mapping _mapping;
        protected Project _prj;
        protected Document _doc;
        /// <summary>
        /// Used only to refresh the grid's rows each time MappingItems is read.
        /// </summary>
        internal DataGrid _grid;
        private IAttributeSource _selectedSource;
        private bool _mappingIsLoading;
        protected List<MappingItem> _mappingItems;
        protected List<IAttributeSource> _targets;
        private IAttributeSource _selectedTarget;
        private Window _parentWindow;
        private bool _readOnlyModel;
        private ObservableCollection<IAttributeSource> _allSources;
        private bool _canChangeSource;
        private ObservableCollection<IAttribute> _attributesNotSet;
        /// <summary>
        /// Rebuilds all selection state from _mapping. It returns true when the document or project
        /// for the mapping type was present, or when the mapping has no stored source yet.
        /// </summary>
        protected bool ReInit()
        {
            var haveSources = false;
            // The field is cleared directly so that the SelectedSource setter's prompt and its
            // item reset do not run.
            _selectedSource = null;
            List<IAttributeSource> sources = new List<IAttributeSource>();
            // An existing collection is cleared rather than replaced, so views bound to AllSources
            // keep the same instance.
            if (AllSources == null)
                AllSources = new ObservableCollection<IAttributeSource>();
            else
                AllSources.Clear();
            if (_mapping.Type == MappingType.RevitDocument) { 
                if (null != _doc)
                {
                    sources = AttrHelper.GetAttributeSources(_doc, false, false); 
                    haveSources = true;
                }
                foreach (var s in sources)
                    AllSources.Add(s);
            }
            
            else if (_mapping.Type == MappingType.ProjectWise) {
                if (null != _prj)
                {
                    sources = PwAttrHelper.GetProjectAttributeSources(_prj, false);
                    haveSources = true;
                }
                foreach (var s in sources)
                    AllSources.Add(s);
            }

            // The field is nulled first because the setter only prompts about lost changes when a
            // previous target exists. Assigning SelectedTarget also runs PopulateMapping, which
            // resets AttributesNotSet to the null entry plus the target's attributes.
            _selectedTarget = null;
            SelectedTarget = Targets.FirstOrDefault(e => e.Name == _mapping.Target);
            // With no stored source, a Revit mapping selects the first source through the setter.
            // Because _selectedSource is null here, no prompt appears. A ProjectWise mapping
            // selects a target automatically only when exactly one target exists.
            if (String.IsNullOrEmpty(_mapping.Source))
            {
                if (_mapping.Type != MappingType.ProjectWise)
                    SelectedSource = AllSources.FirstOrDefault();
                if (_mapping.Type == MappingType.ProjectWise && SelectedTarget == null && Targets.Count == 1)
                {
                    SelectedTarget = Targets.First();
                }
                haveSources = true;
            }
            else
            {
                // The field is set directly so no reload happens. It stays null if no source has
                // the stored name.
                _selectedSource = AllSources.FirstOrDefault(e => e.Name == _mapping.Source);
                if (!String.IsNullOrEmpty(_mapping.Target))
                {

                    // Check if target is here as well
                    if (_mapping.Type == MappingType.ProjectWise && SelectedTarget == null) {
                        SelectedTarget = Targets.FirstOrDefault();
                        if (null == SelectedTarget)
                        {
                            // Add the mappings
                            ReadOnlyModel = true;
                            foreach (var prms in _mapping.Map)
                            {
                                string dispName;
                                // On a miss, TryGetValue sets dispName to null, so it is replaced
                                // with an empty string.
                                if (!_mapping.TargetDisplayNames.TryGetValue(prms.Value, out dispName))
                                    dispName = "";
                                AttributesNotSet.Add(new ReadOnlyAttribute {
                                    Name = prms.Value, DisplayName = dispName
                                });
                            }
                        }
                    }

                    // Each Map entry is keyed by the source attribute name and its value is the
                    // target attribute name. The target is resolved by name in AttributesNotSet,
                    // skipping the null entry, and is left null when nothing matches. Missing type
                    // or display-name entries stay null.
                    _mappingItems = new List<MappingItem>();
                    foreach (var param in _mapping.Map)
                    {
                        string sourceType;
                        string targetType;
                        string sourceDispName;

                        _mapping.SourcePropertyTypes.TryGetValue(param.Key, out sourceType);
                        _mapping.TargetPropertyTypes.TryGetValue(param.Value, out targetType);
                        _mapping.SourceDisplayNames.TryGetValue(param.Key, out sourceDispName);

                        _mappingItems.Add(new MappingItem
                        {
                            SourceName = param.Key,
                            SourceType = sourceType,
                            TargetType = targetType,
                            SourceDisplayName = sourceDispName,
                            AvailableAttributes = this.AttributesNotSet,
                            Target = AttributesNotSet.FirstOrDefault(attr => NullAttribute.Instance != attr && attr.Name == param.Value)
                        });
                    }
                    // Only a loaded mapping that has a stored target locks the source.
                    CanChangeSource = false;
                }
            }
            
            return haveSources;
        }
        /// <summary>
        /// AttributesNotSet must exist before ReInit, because ReInit and PopulateMapping add to it.
        /// Its first entry, NullAttribute.Instance, stands for "no target". CanChangeSource starts
        /// as true, and ReInit may set it to false.
        /// </summary>
        public MappingViewModel(Document doc, Project prj, Mapping m)
        {
            _mapping = m;
            _doc = doc;
            _prj = prj;
            AttributesNotSet = new ObservableCollection<IAttribute> { NullAttribute.Instance };
            CanChangeSource = true;
            ReInit();
        }

        public Window ParentWindow { get => _parentWindow;
                set => _parentWindow = value; }
        public bool ReadOnlyModel { get => _readOnlyModel;
                set => _readOnlyModel = value; }
        public bool EnableEdit
        {
            get { return !ReadOnlyModel; }
        }

        /// <summary>
        /// An empty string means no warning. A missing document is reported first: as the missing
        /// target for ProjectWise, or as the missing source for Revit. After that, a ProjectWise
        /// mapping needs a project with a non-empty ConnectProjectId.
        /// </summary>
        public string WarningText
        {
            get
            {
                if (_doc == null)
                {
                    if (_mapping.Type == MappingType.ProjectWise)
                        return LocalizedStrings.MappingViewModel_WarningText_No_Document_is_opened_to_be_used_as_target_for_mapping;
                    if (_mapping.Type == MappingType.RevitDocument)
                        return LocalizedStrings.MappingViewModel_WarningText_No_Document_is_opened_to_be_used_as_source_for_mapping;
                }
                if (_mapping.Type == MappingType.ProjectWise && (_prj == null || String.IsNullOrEmpty(_prj.ConnectProjectId)))
                    return LocalizedStrings.MappingViewModel_WarningText_There_is_no_associated_ProjectWise_project_to_be_used_as_target_for_mapping;
                return "";
            }
        }

        /// <summary>
        /// For Revit, the warning counts only while no items exist. Reading MappingItems here may
        /// start the background load.
        /// </summary>
        public bool HaveWarning
        {
            get
            {
                if (_mapping.Type == MappingType.ProjectWise)
                    return !String.IsNullOrEmpty(WarningText);
                else if (_mapping.Type == MappingType.RevitDocument)
                {
                    // Only in case we didn't have mapping yet
                    if (MappingItems == null || MappingItems.Count == 0)
                        return !string.IsNullOrEmpty(WarningText);
                }
                return false;
            }
        }

        /// <summary>
        /// The dictionaries are replaced outright, so entries for removed items do not survive. A
        /// read-only model leaves the mapping untouched. An item with no target is stored with an
        /// empty target name. Source names must be unique, and so must targets that carry a type,
        /// because Dictionary.Add throws on a repeated key.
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
            {
                foreach (var mi in _mappingItems)
                {
                    _mapping.Map.Add(mi.SourceName, mi.Target != null ? mi.Target.Name : "");
                    if (!string.IsNullOrEmpty(mi.SourceType))
                        _mapping.SourcePropertyTypes.Add(mi.SourceName, mi.SourceType);
                    if (!string.IsNullOrEmpty(mi.SourceDisplayName))
                        _mapping.SourceDisplayNames.Add(mi.SourceName, mi.SourceDisplayName);
                    if (mi.Target != null) { 
                        if (!string.IsNullOrEmpty(mi.TargetType))
                            _mapping.TargetPropertyTypes.Add(mi.Target.Name, mi.TargetType);
                    }
                }
            }
            _mapping.Target = SelectedTarget != null ? SelectedTarget.Name : "";
            _mapping.Source = SelectedSource != null ? SelectedSource.Name : "";
        }

        /// <summary>
        /// Changing the name is announced as a CanSaveChanges change, since an empty name denies
        /// saving.
        /// </summary>
        public string Name
        {
            get { return _mapping.Name; }
            set 
            { 
                _mapping.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> CanSaveChanges));
            }
        }

        public string Description {
            get { return ((NamedObject)_mapping).Description; }
            set 
            { 
                ((NamedObject)_mapping).Description = value;
            }
        }
        public ObservableCollection<IAttributeSource> AllSources
        {
            get { return _allSources; }
            set { _allSources = value; }
        }
        public IAttributeSource SelectedSource
        {
            get { return _selectedSource; }
            set
            {


                // When there is a current source and some item has a chosen target, the user is
                // asked to confirm. Answering No throws before DoSelectSource runs, so the old
                // selection and items remain.
                if (value == _selectedSource) return;
                if (_selectedSource != null && HaveMappingChanges)
                {
                    if (Ump.Provider.MsgBox(LocalizedStrings.MappingWillbeLost,
                            LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor, MessageBoxButton.YesNo,
                            MessageBoxImage.Warning) == MessageBoxResult.No)
                        throw new ArgumentException("SelectedSource is cancelled");
                }

                DoSelectSource(value, false);
            }
        }

        /// <summary>
        /// Nulling _mappingItems makes the next MappingItems read rebuild the items from the new
        /// source. Any pending background result then fails its CompareExchange and is dropped.
        /// Reassigning SelectedTarget to itself runs the setter's PopulateMapping, which refreshes
        /// the target choices. No prompt appears because, with no items, HaveMappingChanges is
        /// false.
        /// </summary>
        protected void DoSelectSource(IAttributeSource newSource, bool forceReload = false)
        {
            _selectedSource = newSource;
            MappingIsLoading = false;
            _mappingItems = null;
            SelectedTarget = SelectedTarget;
            if (forceReload)
                PopulateMapping();
            OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> SelectedSource));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> MappingItems));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> CanSaveChanges));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DenySourceNameChange));
            UpdateCommandsState();
        }

        /// <summary>
        /// This is an empty hook that derived classes override. It is called after each source
        /// change.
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
                if (value == _mappingIsLoading) return;
                _mappingIsLoading = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> MappingIsLoading));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> MappingIsReady));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> CanSaveChanges));
            }
        }

        public bool MappingIsReady
        {
            get
            {
                return !MappingIsLoading;
            }
        }

        /// <summary>
        /// The items are built lazily. An empty placeholder list is returned at once while a task
        /// builds one unmapped item per source attribute. The task swaps in its list only if
        /// _mappingItems still refers to that placeholder.
        /// </summary>
        public List<MappingItem> MappingItems
        {
            get
            {
                // Items loaded by ReInit are still returned even when no source is selected.
                if (SelectedSource == null && null == _mappingItems)
                    return null;
                if (null == _mappingItems)
                {
                    _mappingItems = new List<MappingItem>();
                    var source = SelectedSource;
                    var placeholder = _mappingItems;
                    if (source != null)
                    {
                        Task.Factory.StartNew(() =>
                        {
                            MappingIsLoading = true;
                            var items = new List<MappingItem>();
                            foreach (var newProp in source.Attributes)
                            {
                                items.Add(new MappingItem
                                {
                                    SourceName = newProp.Name,
                                    SourceType = newProp.AttributeType,
                                    SourceDisplayName = newProp.DisplayName,
                                    Target = null,
                                    TargetType = null,
                                    AvailableAttributes = AttributesNotSet
                                });
                            }
                            // If the source changed during the load, _mappingItems no longer
                            // equals the placeholder, so the stale list is discarded and no
                            // notification is raised. The notification and the loading flag are
                            // set from the task's thread.
                            if (ReferenceEquals(Interlocked.CompareExchange(ref _mappingItems, items, placeholder), placeholder))
                            {
                                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> MappingItems));
                                MappingIsLoading = false;
                            }
                        });
                    }
                }
                if (null != _grid)
                    _grid.Items.Refresh();
                return _mappingItems;
            }
        }

        /// <summary>
        /// The targets are cached after the first load. A Revit mapping takes its targets from the
        /// ProjectWise environment of the active session connection. A ProjectWise mapping takes
        /// them from the Revit document, or gets an empty list when there is no document. For any
        /// other type the list stays null.
        /// </summary>
        public List<IAttributeSource> Targets
        {
            get
            {
                if (null == _targets)
                {
                    if (_mapping.Type == MappingType.RevitDocument)
                        _targets = PwAttrHelper.GetEnvironmentAttributeSources(((ISession)Dms.Provider).ActiveConnection);
                    else if (_mapping.Type == MappingType.ProjectWise)
                        _targets = _doc != null ? AttrHelper.GetAttributeSources(_doc, false, true) : new List<IAttributeSource>();    
                }
                return _targets;
            }
        }

        /// <summary>
        /// Each existing item's mapping is reset first. The same AttributesNotSet instance is then
        /// refilled rather than replaced, because every item holds it as AvailableAttributes.
        /// </summary>
        private void PopulateMapping()
        {
            if (null != _mappingItems)
                MappingItems.ForEach(mi => mi.ResetMapping());
            AttributesNotSet.Clear();
            AttributesNotSet.Add(NullAttribute.Instance);
            if (null != _selectedTarget)
            {
                foreach (var attr in _selectedTarget.Attributes) AttributesNotSet.Add(attr);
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
                // A prompt appears only when moving away from a non-null target while some item
                // has a chosen target. Answering No throws and leaves everything unchanged.
                if (_selectedTarget != null && _selectedTarget != value && HaveMappingChanges)
                {
                    if (Ump.Provider.MsgBox(LocalizedStrings.MappingWillBeLostTrg, LocalizedStrings.MappingViewModel_SelectedSource_Mapping_Editor,
                        MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.No)
                        throw new ArgumentException("SelectedTarget is cancelled");
                }
                // Even assigning the same value repopulates the choices, and DoSelectSource
                // depends on this.
                _selectedTarget = value;
                PopulateMapping();
                OnPropertyChanged(PropertySupport.ExtractPropertyName(()=> CanSaveChanges));
            }
        }


        

        /// <summary>
        /// This is true only when at least one item has a chosen target. It decides whether
        /// changing the source or target asks for confirmation.
        /// </summary>
        public bool HaveMappingChanges
        {
            get { return _mappingItems != null && _mappingItems.Any(itm => itm.Target != null); }
        }
        /// <summary>
        /// Any item at all counts as a change, even if no target was chosen for it.
        /// </summary>
        public virtual bool HaveChanges
        {
            get { return _mappingItems != null && _mappingItems.Any(); }
        }

        public bool CanChangeSource
        {
            get { return _canChangeSource; }
            set { _canChangeSource = value; }
        }
        /// <summary>
        /// Saving needs a name, an editable model and both a source and a target.
        /// </summary>
        protected bool SaveChangesDenied
        {
            get
            {
                return (string.IsNullOrEmpty(Name) || ReadOnlyModel ||
                    SelectedTarget == null
                    || SelectedSource == null);
            }
        }
        /// <summary>
        /// For example, with the name "A", a source and a target selected and a writable model,
        /// this stays false while the items list is still the empty placeholder. It becomes true
        /// once the background load swaps in a non-empty list.
        /// </summary>
        public virtual bool CanSaveChanges
        {
            get {
                return !SaveChangesDenied
                    && HaveChanges;
            }
        }

        /// <summary>
        /// Once a source is selected, the name is locked from changes.
        /// </summary>
        public bool DenySourceNameChange
        {
            get { return SelectedSource != null; }
        }

        public ObservableCollection<IAttribute> AttributesNotSet { get => _attributesNotSet;
            set => _attributesNotSet = value; }
    }
}
