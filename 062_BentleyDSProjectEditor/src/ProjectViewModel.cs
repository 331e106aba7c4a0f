/*
 * Wraps one data shortcut project for the editor: it keeps the project's datasource, builds one
 * DatashortcutViewModel per shortcut, runs project validation and derives lists of the documents
 * that reference the project or that the project document references. Each derived list is built
 * from DMS reference information the first time it is read, and then cached in a field. The cache
 * lasts until ResetReferencesToProject or ResetSourceDocumentMonikers sets it back to null and
 * raises change notifications, so bound views read it again. Moniker lookups use a cache per
 * instance. IsModified, IsReadOnly and ReferencesToProject dereference ProjectEditorViewModel, and
 * the shortcut lists read Project, so both must be set first.
 */
namespace Bentley.DSProjectEditor
{
  using System;
  using System.Collections.Generic;
  using System.Linq;


  using CivilDataShortcut;

  using DmsApi;
  using DmsApi.Storage;


  public class ProjectViewModel : PropertyObservable
  {
    private DataShortcutProject _project;

    public ProjectEditorViewModel ProjectEditorViewModel { get; set; }

    public DataShortcutProject Project
    {
      get { return _project; }
      set
      {
        // A guard on the same instance skips reading the datasource again and skips the change
        // notification.
        if (_project == value)
        {
          return;
        }

        _project = value;
        // The datasource is taken from the new project's ODMAID at this point. GetMoniker later
        // compares document ids against it, so the moniker cache only serves documents from the
        // current project's datasource.
        _projectDatasource = _project.ODMAID.GetDatasource();
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Project));
      }
    }

    private string _projectDatasource;
    public string ProjectDatasource { get { return _projectDatasource; } }

    /// <summary>
    /// Runs only when no result is stored, so repeated calls keep the first error list. To force a
    /// fresh run, _errors must be cleared first, as UpdateDataShortcutViewModels does when
    /// reValidate is true.
    /// </summary>
    public void Validate()
    {
      if(_errors == null)
      {
        _errors = Validatior.Validate(this, DataShortcutViewModels);
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Errors));
      }
    }

    /// <summary>
    /// With reCreate, the view model list is rebuilt from Project.Items, and every view model
    /// receives the same full list of shortcuts. Project validation then runs, followed by an
    /// update of each shortcut view model that may also validate it.
    /// </summary>
    public void UpdateDataShortcutViewModels(bool reCreate = true, bool reValidate = true)
    {
      if(reCreate)
      {
        ((CivilDmsProvider)WDManager.Dms).EnableReferenceInformationCaching = true;
        // Reference information caching on the provider is switched on only while the view models
        // are constructed.
        List<DataShortcut> allDataShortcuts = Project.Items.ToList();
        DataShortcutViewModels =
          allDataShortcuts.Select(d => new DatashortcutViewModel(d, allDataShortcuts, this)).ToList();
        ((CivilDmsProvider)WDManager.Dms).EnableReferenceInformationCaching = false;
      }

      // With reValidate the stored errors are discarded and computed again. Without it, Validate
      // runs only when ValidateOnOpen is set. For example, with reValidate false, ValidateOnOpen
      // true and errors already stored, Validate returns at once and the old errors stay.
      if (reValidate || ProjectEditorViewModel.ValidateOnOpen)
      {
        if (reValidate)
        {
          _errors = null;
        }
        this.Validate();
      }

      if(DataShortcutViewModels != null)
      {

        foreach (DatashortcutViewModel dsvm in DataShortcutViewModels)
        {
          // A shortcut is validated either when revalidation was requested, or when it has no
          // errors yet and ValidateOnOpen is set. For example, with reValidate false, Errors null
          // and ValidateOnOpen true, UpdateModel(true) is called.
          bool validate = dsvm.Errors == null && ProjectEditorViewModel.ValidateOnOpen;
          dsvm.UpdateModel(reValidate || validate);
        }
      }

    }

    /// <summary>
    /// The new view model is appended first, so the loop below also adds its own shortcut to its
    /// own DataShortcuts list, along with adding it to every existing view model's list.
    /// </summary>
    public void Add(DatashortcutViewModel dsvm)
    {
      dsvm.ProjectViewModel = this;
      DataShortcutViewModels.Add(dsvm);
      foreach (var dsv in DataShortcutViewModels)
      {
        dsv.DataShortcuts.Add(dsvm.DataShortcut);
      }

      dsvm.UpdateModel(true);
    }

    public void Add(DataShortcut d)
    {
      // The list of shortcuts is taken before the new view model is appended. The new shortcut
      // reaches that view model's list through the loop in the other Add overload.
      this.Add(new DatashortcutViewModel(d, (from ds in this.DataShortcutViewModels select ds.DataShortcut).ToList(), this));
    }

    /// <summary>
    /// The view model is removed first, so only the remaining view models have the shortcut taken
    /// out of their lists. The removed one keeps its own list and is still updated with validation.
    /// </summary>
    public void Remove(DatashortcutViewModel dsvm)
    {
      dsvm.ProjectViewModel = this;
      DataShortcutViewModels.Remove(dsvm);
      foreach (var dsv in DataShortcutViewModels)
      {
        dsv.DataShortcuts.Remove(dsvm.DataShortcut);
      }

      dsvm.UpdateModel(true);
    }

    private DmsDocument _document;
    public DmsDocument Document
    {
      get { return _document; }
      set
      {
        if (_document == value)
        {
          return;
        }

        _document = value;

        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Document));
      }
    }

    /// <summary>
    /// Stamped in UTC on every assignment to IsModified, including an assignment of the value it
    /// already has.
    /// </summary>
    public DateTime LastChanged { get; private set; }

    private bool _isModified;
    /// <summary>
    /// Has no equality guard, so every assignment notifies the view and refreshes whether Save and
    /// Reload can execute. It also refreshes the editor's DatashortcutList and resets its
    /// validation results.
    /// </summary>
    public bool IsModified 
    { 
      get { return _isModified; } 
      set
      {
        _isModified = value;
        LastChanged = DateTime.UtcNow;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsModified));
        ProjectEditorViewModel.SaveProjectCmd.RaiseCanExecuteChanged();
        ProjectEditorViewModel.ReloadProjectCmd.RaiseCanExecuteChanged();
        ProjectEditorViewModel.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectEditorViewModel.DatashortcutList));
        ProjectEditorViewModel.ResetValidationResults();
      } 
    }
    
    private bool _isReadOnly;
    public bool IsReadOnly 
    { 
      get { return _isReadOnly; } 
      set
      {
        _isReadOnly = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsReadOnly));
        ProjectEditorViewModel.SaveProjectCmd.RaiseCanExecuteChanged();
        ProjectEditorViewModel.ReloadProjectCmd.RaiseCanExecuteChanged();
        ProjectEditorViewModel.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ProjectEditorViewModel.DatashortcutList));
        ProjectEditorViewModel.ResetValidationResults();
      } 
    }

    private List<ValidationError> _errors;
    public List<ValidationError> Errors { get { return _errors; } }

    private List<ReferenceInformation> _refInfoToProject;
    /// <summary>
    /// Built once from the provider's references to the project document. When HideUsageByVersions
    /// is set, references whose master is a version are dropped. A change to that setting only
    /// takes effect after ResetReferencesToProject.
    /// </summary>
    public List<ReferenceInformation> ReferencesToProject
    {
      get
      {
        if(_refInfoToProject == null)
        {
          if(ProjectEditorViewModel.HideUsageByVersions)
          {
            _refInfoToProject = new List<ReferenceInformation>();
            foreach (var rif in Dms.Provider.References.GetReferencesTo(this.Document.OdmaId))
            {
              if(!rif.MasterOdmaid.IsVersion())
              {
                _refInfoToProject.Add(rif);
              }
            }
          }
          else
          {
            _refInfoToProject = Dms.Provider.References.GetReferencesTo(Document.OdmaId);
          }
        }
        return _refInfoToProject;
      }
    }

    private List<DatashortcutViewModel> _dataShortcutViewModels;
    /// <summary>
    /// Built on first read, the same way as the reCreate branch of UpdateDataShortcutViewModels.
    /// The private setter lets that method replace the whole list.
    /// </summary>
    public List<DatashortcutViewModel> DataShortcutViewModels 
    {
      get
      {
        if (_dataShortcutViewModels == null)
        {
          ((CivilDmsProvider)WDManager.Dms).EnableReferenceInformationCaching = true;
          List<DataShortcut> allDataShortcuts = Project.Items.ToList();
          _dataShortcutViewModels =
            allDataShortcuts.Select(d => new DatashortcutViewModel(d, allDataShortcuts, this))
              .ToList();
          ((CivilDmsProvider)WDManager.Dms).EnableReferenceInformationCaching = false;
        }

        return _dataShortcutViewModels;
      } 
      private set
      {
        _dataShortcutViewModels = value;
      }
    }

    /// <summary>
    /// Clears every cache derived from ReferencesToProject, so the next read of any of these
    /// properties queries the provider again.
    /// </summary>
    internal void ResetReferencesToProject()
    {
      _refInfoToProject = null;
      _associatedDocumentOdmaids = null;
      _associatedDocuments = null;
      _masterDocumentsUsage = null;
      _masterMissingRefs = null;
      _masterDocumentMonikers = null;
      _associatedOtherDocuments = null;
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ReferencesToProject));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MasterDocuments));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => MasterDocumentsUsage));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedDocuments));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedDocumentOdmaids));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssociatedOtherDocuments));
    }

    public List<string> GetMasterDocuments(IEnumerable<DataShortcut> shortcuts)
    {
      // The dictionary serves as a set of distinct model ids. For example, shortcuts with ModelId
      // 5, 5 and 7 give the keys {5, 7}. Master ids can repeat in the result when one master
      // references several of those models.
      Dictionary<int, int> affectedModels = shortcuts.Select(s => s.ModelId).Distinct().ToDictionary(s => s, s => s);
      return ReferencesToProject.Where(r => affectedModels.ContainsKey((int)r.ModelId)).Select(r => r.MasterOdmaid).ToList();
    }

    private List<string> _sourceDocumentMonikers;
    public List<string> SourceDocumentMonikers
    {
      get
      {
        if(_sourceDocumentMonikers == null)
        {
          // Distinct monikers from SourceDocumentUsage, so reading this builds that list if it
          // does not exist yet.
          _sourceDocumentMonikers = SourceDocumentUsage.Select(r => r.Moniker).Distinct().ToList();
        }

        return _sourceDocumentMonikers;
      }
    }

    private Dictionary<int, DataShortcut> _modelToDatashortcut;

    /// <summary>
    /// Maps each non-zero ModelId to a shortcut. When two shortcuts share a ModelId, the first one
    /// in Project.Items is kept.
    /// </summary>
    internal Dictionary<int, DataShortcut> ModelToDatashortcut
    {
      get
      {
        if (_modelToDatashortcut == null)
        {
          _modelToDatashortcut = new Dictionary<int, DataShortcut>();
          foreach (var dataShortcut in Project.Items)
          {
            if (dataShortcut.ModelId != 0 && !_modelToDatashortcut.ContainsKey(dataShortcut.ModelId))
            {
              _modelToDatashortcut.Add(dataShortcut.ModelId, dataShortcut);
            }
          }
        }
        return _modelToDatashortcut;
      }
    }

    private List<DocumentToDatashortcutsViewModel> _sourceDocumentUsage;
    /// <summary>
    /// Groups the project document's outgoing references by the referenced document's odmaid. It
    /// keeps only references whose MasterModelId belongs to a shortcut. For example, two references
    /// to document A with models 3 and 4 give one entry for A with two DataShortcutInfo items.
    /// </summary>
    public List<DocumentToDatashortcutsViewModel> SourceDocumentUsage
    {
      get
      {
        if(_sourceDocumentUsage == null)
        {
          Dictionary<string,List<DataShortcutInfo>> m2d = new Dictionary<string,List<DataShortcutInfo>>();

          Dictionary<int, DataShortcut> model2dataShortcut = ModelToDatashortcut;

          foreach (var reference in Document.References.ReferenceInformation)
          {
            if (model2dataShortcut.ContainsKey((int)reference.MasterModelId))
            {
              if (!m2d.ContainsKey(reference.Odmaid))
              {
                m2d.Add(reference.Odmaid, new List<DataShortcutInfo>());
              }
              m2d[reference.Odmaid].Add(new DataShortcutInfo(model2dataShortcut[(int)reference.MasterModelId]));
            }
          }

          _sourceDocumentUsage = (from p in m2d
                                 select new DocumentToDatashortcutsViewModel()
                                 {
                                   Odmaid = p.Key,
                                   Datashortcuts = p.Value,
                                   IsAssociated = AssociatedDocumentOdmaids.Contains(p.Key)
                                 }).OrderBy(r => r.Moniker).ToList(); ;
        }

        return _sourceDocumentUsage;
      }
    }

    /// <summary>
    /// Also empties the moniker cache, so monikers are fetched again when the lists are rebuilt.
    /// </summary>
    internal void ResetSourceDocumentMonikers()
    {
      _sourceDocumentMonikers = null;
      _sourceDocumentUsage = null;
      _modelToDatashortcut = null;
      _monikerCache.Clear();
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SourceDocumentMonikers));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SourceDocumentUsage));
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DatashortcutsCount));
    }

    private int? _datashortcutsCount;
    /// <summary>
    /// Counted once from Project.Items and cached in the nullable field.
    /// </summary>
    public int DatashortcutsCount
    {
      get
      {
        if (!_datashortcutsCount.HasValue)
        {
          _datashortcutsCount = Project.Items.Count();
        }

        return _datashortcutsCount.Value;
      }
    }

    private List<string> _masterDocumentMonikers;
    public List<string> MasterDocuments
    {
      get
      {
        if (_masterDocumentMonikers == null)
        {
          _masterDocumentMonikers = MasterDocumentsUsage.Select(r => r.Moniker).Distinct().ToList();
        }

        return _masterDocumentMonikers;
      }
    }

    private List<ReferenceInformation> _masterMissingRefs;
    private List<DocumentToDatashortcutsViewModel> _masterDocumentsUsage;
    /// <summary>
    /// Groups the references to the project by master document and skips entries at project level.
    /// References whose model has no shortcut are collected separately. Each master with such
    /// references then gets an extra entry after the sorted list, built from the project and the
    /// model id, with IsAssociated left unset. A master whose references all lack a shortcut still
    /// gets an empty entry from the first pass.
    /// </summary>
    public List<DocumentToDatashortcutsViewModel> MasterDocumentsUsage
    {
      get
      {
        if (_masterDocumentsUsage == null)
        {
          Dictionary<string, List<DataShortcutInfo>> m2d = new Dictionary<string, List<DataShortcutInfo>>();
          _masterMissingRefs = new List<ReferenceInformation>();
          Dictionary<int, DataShortcut> model2dataShortcut = ModelToDatashortcut;

          foreach (ReferenceInformation reference in this.ReferencesToProject.Where(r => r.ModelId != CivilDmsProvider.Project_ModelID))
          {
            if (!m2d.ContainsKey(reference.MasterOdmaid))
            {
              m2d.Add(reference.MasterOdmaid, new List<DataShortcutInfo>());
            }
            if (!model2dataShortcut.ContainsKey((int)reference.ModelId))
            {
              _masterMissingRefs.Add(reference);
            }
            else
            {
              m2d[reference.MasterOdmaid].Add(new DataShortcutInfo(model2dataShortcut[(int)reference.ModelId]));
            }
          }

          _masterDocumentsUsage = (from p in m2d
                                  select new DocumentToDatashortcutsViewModel()
                                  {
                                    Odmaid = p.Key,
                                    Datashortcuts = p.Value,
                                    IsAssociated = AssociatedDocumentOdmaids.Contains(p.Key)
                                  }).OrderBy(r => r.Moniker).ToList();

          foreach (string mOdma in _masterMissingRefs.Select(r => r.MasterOdmaid).Distinct())
          {
            List<DataShortcutInfo> lst = new List<DataShortcutInfo>();
            foreach (ReferenceInformation rif in _masterMissingRefs.Where(r => r.MasterOdmaid == mOdma))
            {
              lst.Add(new DataShortcutInfo(this.Project, (int)rif.ModelId));
            }

            _masterDocumentsUsage.Add(new DocumentToDatashortcutsViewModel()
            {
              Odmaid = mOdma,
              Datashortcuts = lst,
            });
          }
          
        }

        return _masterDocumentsUsage;
      }
    }

    private List<string> _associatedDocumentOdmaids;
    /// <summary>
    /// Project-level references are the ones whose ModelId equals Project_ModelID. Their distinct
    /// masters count as associated documents.
    /// </summary>
    public List<string> AssociatedDocumentOdmaids
    {
      get
      {
        if (_associatedDocumentOdmaids == null)
        {
          _associatedDocumentOdmaids = (from r in ReferencesToProject where r.ModelId == CivilDmsProvider.Project_ModelID
                                       select r.MasterOdmaid).Distinct().ToList();
        }

        return _associatedDocumentOdmaids;
      }
    }

    private List<string> _associatedDocuments;
    public List<string> AssociatedDocuments
    {
      get
      {
        if (_associatedDocuments == null)
        {
          // Resolving each odmaid through GetMoniker means that documents outside the project
          // datasource appear as the undefined text.
          _associatedDocuments = AssociatedDocumentOdmaids.Select(r => GetMoniker(r)).OrderBy(r => r).ToList();
        }

        return _associatedDocuments;
      }
    }

    private List<string> _associatedOtherDocuments;
    public List<string> AssociatedOtherDocuments
    {
      get
      {
        if (_associatedOtherDocuments == null)
        {
          // Reading this property also builds MasterDocuments and SourceDocumentMonikers. The
          // result holds associated documents that are neither masters nor sources.
          _associatedOtherDocuments = AssociatedDocuments.Where(d => !MasterDocuments.Contains(d) && !SourceDocumentMonikers.Contains(d)).OrderBy(r => r).ToList();
        }

        return _associatedOtherDocuments;
      }
    }

    /// <summary>
    /// A null or empty id gives the undefined text. On a cache miss, only ids in the project's
    /// datasource are looked up and cached. Any other id leaves moniker null, so it returns the
    /// undefined text each time without being cached. An empty moniker from the provider is cached,
    /// and it also displays as undefined.
    /// </summary>
    public string GetMoniker(string odmaid)
    {
      if (string.IsNullOrEmpty(odmaid))
      {
        return Localisation._undefined_;
      }

      if (!_monikerCache.TryGetValue(odmaid, out string moniker))
      {
        if (odmaid.IsInDatasource(_projectDatasource))
        {
          moniker = Dms.Provider.DocumentInfo.GetMoniker(odmaid);
          _monikerCache.Add(odmaid, moniker);
        }
      }

      return string.IsNullOrEmpty(moniker) ? Localisation._undefined_ : moniker;
    }

    /// <summary>
    /// Drops one cached moniker so the next GetMoniker fetches it again. Lists built earlier keep
    /// the old text until they are reset.
    /// </summary>
    public void InvalidateMoniker(string odmaid)
    {
      if (_monikerCache.ContainsKey(odmaid))
      {
        _monikerCache.Remove(odmaid);
      }
    }

    /// <summary>
    /// Keyed by odmaid and filled by GetMoniker. ResetSourceDocumentMonikers clears all of it, and
    /// InvalidateMoniker removes one entry.
    /// </summary>
    private Dictionary<string, string> _monikerCache = new Dictionary<string, string>();

    public string ProjectName { get; set; }
    /// <summary>
    /// Returns ProjectName unchanged, so it has no setter of its own and raises no change
    /// notification.
    /// </summary>
    public string Name { get { return ProjectName; } }
  }
}
