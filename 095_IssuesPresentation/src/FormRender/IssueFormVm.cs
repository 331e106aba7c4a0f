/*
 * A WPF view model that renders one issue form from a form-definition XML and an optional
 * workflow, and routes edits, saves, comments, attachments and workflow transitions to an
 * IssueViewModel. The constructor parses the XML on a background task into a binding map, label
 * and type tables and a list of property editors. Assigning IssueViewModel waits for that task,
 * binds the editors, initialises the audit trail and commands, loads grid rows and navigates the
 * embedded browser. Edits arrive through ChangedInstance and are merged into the issue's property
 * bag by UpdateInstance just before Save validates required fields and persists.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using IssuesPresentation.Controls;
using IssuesPresentation.Utils;
using IssuesProvider;
using ProjectWise.Integrations.Common.Utils;
using static IssuesProvider.IrsClient;
using IssuesProvider.IrsModel;

namespace IssuesPresentation.FormRender {
    /// <summary>
    /// Most members below read IssueViewModel directly, so they assume it has already been
    /// assigned; the commands only exist after that assignment.
    /// </summary>
    public class IssueFormVm : PropertyObservable {
        /// <summary>
        /// Filled on the application dispatcher by the IssueViewModel setter with only those
        /// editors whose Value is a non-empty string.
        /// </summary>
        private readonly ObservableCollection<LabeledControlVM> _propertyWithValues = new ObservableCollection<LabeledControlVM>();
        private readonly IssuesProvider.IrsModel.FormDefinition _formDef;
        private readonly IssuesProvider.IrsModel.Workflow _wfDef;
        private Transition _defaultTransition = null;
        private readonly ObservableCollection<WfStateListItem> _otherTransitions = new ObservableCollection<WfStateListItem>();
        /// <summary>
        /// ElementId to binding path, built by BuildBindingMap and used both for editor bindings
        /// and for required-field validation.
        /// </summary>
        private BindingMap _bindingsMap;
        /// <summary>
        /// Binding path to display label (first label seen for a path wins); passed with _propTypes
        /// to AuditTrailVm.Init.
        /// </summary>
        private Dictionary<string, string> _propNames;
        private Dictionary<string, string> _propTypes;
        /// <summary>
        /// One lock object per image id, so concurrent lookups of the same image resolve its local
        /// path once; _imagePaths caches the resolved paths.
        /// </summary>
        private Dictionary<string, object> _imageSync = new Dictionary<string, object>();
        private Dictionary<string, string> _imagePaths = new Dictionary<string, string>();

        /// <summary>
        /// Must be assigned before IssueViewModel is set: the setter passes this grid to
        /// AuditTrailVm.Init, and WebNavigate returns early while _web is null.
        /// </summary>
        internal DataGrid _auditTrailGrid;
        internal WebBrowser _web;

        /// <summary>
        /// Latest edited issue instance, held until UpdateInstance copies its properties into the
        /// issue.
        /// </summary>
        private Instance _changedInstance;

        public Instance ChangedInstance
        {
            get { return _changedInstance; }
            // An instance of the issue's own class replaces the pending change; any other class is
            // treated as a grid row and its properties are merged into the GridInstances entry
            // with the same instanceId, unmatched rows being ignored. Either case flags the issue
            // as having editing changes.
            set {
                if (value.className == IssueClassName) _changedInstance = value;
                else {
                    Instance inst = GridInstances.FirstOrDefault(i => i.instanceId == value.instanceId);
                    if (null != inst) {
                        Instance gridInst = GridInstances[GridInstances.IndexOf(inst)];
                        foreach (KeyValuePair<string, object> kv in value.properties)
                            gridInst.properties[kv.Key] = kv.Value;
                    }
                }
                if (null != IssueViewModel)
                    IssueViewModel.HaveEditingChanges = true;
            }
        }
        private string IssueClassName { get; set; }
        public List<Instance> GridInstances { get; set; }
        /// <summary>
        /// Adds a row whose class and schema come from the incoming instance's "class" and "schema"
        /// properties and whose only property is "id"; because that property bag is non-empty,
        /// UpdateFromGrid later appends a matching row to the issue's grid list.
        /// </summary>
        public void AddGridInstance(Instance instance) {
            GridInstances.Add(new Instance {
                instanceId = instance.instanceId,
                className = instance.properties["class"].ToString(),
                schemaName = instance.properties["schema"].ToString(),
                properties = new Dictionary<string, object> { { "id", instance.instanceId} }
            });
        }

        /// <summary>
        /// Removes the first row with the same instanceId; does nothing when none matches.
        /// </summary>
        public void RemoveGridInstance(Instance instance) {
            Instance inst = GridInstances.FirstOrDefault(i => i.instanceId == instance.instanceId);
            if (null != inst)
                GridInstances.RemoveAt(GridInstances.IndexOf(inst));
        }
        public ImageProvider ImageProvider { get; set; }
        /// <summary>
        /// BuildBindingMap must run before BuildControls because each editor's ValueBinding is
        /// created from _bindingsMap; both run on a thread-pool task so construction returns before
        /// the XML is parsed.
        /// </summary>
        public IssueFormVm(IssuesProvider.IrsModel.FormDefinition formDef, IssuesProvider.IrsModel.Workflow wfDef) {
            _formDef = formDef;
            _wfDef = wfDef;
            // A single delegate instance is kept so the same handler reference can be unsubscribed
            // when IssueViewModel is replaced.
            _modelPropertyChanged = issueViewModel_PropertyChanged;
            
            _initEditors = Task.Factory.StartNew(() => {
                BuildBindingMap();
                BuildControls();
            });
            AuditTrailVm = new AuditTrailVm();
        }
        /// <summary>
        /// Completes when the binding map and editors exist; the IssueViewModel setter blocks on
        /// it.
        /// </summary>
        private readonly Task _initEditors;

        #region Commands
        public ObservableCommand SaveCmd { get; set; }
        public ObservableCommand RevertCmd { get; set; }
        public ObservableCommand AddCommentCmd { get; set; }
        public ObservableCommand AddAttachmentCmd { get; set; }
        public ObservableCommand CaptureAttachmentCmd { get; set; }
        public ObservableCommand ReloadAttachmentsCmd { get; set; }
        public ObservableCommand WfTransitCmd { get; set; }
        #endregion Commands

        private IssueViewModel _issueViewModel;
        public IssueViewModel IssueViewModel {
            get { return _issueViewModel; }
            set {
                // Assigning the same model again is a no-op; otherwise the handler moves from the
                // old model to the new one.
                if (_issueViewModel == value) return;
                if (_issueViewModel != null) _issueViewModel.PropertyChanged -= _modelPropertyChanged;
                _issueViewModel = value;
                if (_issueViewModel != null) _issueViewModel.PropertyChanged += _modelPropertyChanged;
                UpdateStatusTransitions();
                // The continuation binds every editor to the new model, then rebuilds
                // PropertyWithValues on the UI dispatcher because it is an ObservableCollection
                // bound to the view.
                _initEditors.ContinueWith(t => {
                    PropertyEditors.ForEach(pe => pe.DataConext = value);
                    IssueViewModel.IssuesListViewModel.CurrentApp.Dispatcher.Invoke(() =>
                    {
                        _propertyWithValues.Clear();
                        foreach (LabeledControlVM pe in PropertyEditors.ToList()
.Where(pe => pe != null && !string.IsNullOrEmpty(pe.Value as string)))
                        {
                            _propertyWithValues.Add(pe);    
                        }
                    });
                });
                // Blocks until parsing finishes so _propNames and _propTypes are filled for the
                // audit trail; the continuation above may still be running. A fault in the parsing
                // task surfaces here as an AggregateException.
                _initEditors.Wait();
                AuditTrailVm.Init(_issueViewModel, _auditTrailGrid, _propNames, _propTypes);
                // Commands are created anew on every assignment and bound to the model just set;
                // value is dereferenced below, so it is expected to be non-null here.
                CreateCommands();
                IssueClassName = value.Issue.Instance.className;
                GridInstances = value.Issue.GetGridItems();
                WebNavigate();
            }
        }
        public AuditTrailVm AuditTrailVm { get; set; }

        /// <summary>
        /// Two passes over the definition: DataBinding entries supply ElementId-to-path pairs plus
        /// optional label and type, then any LabeledControl supplies a label for paths still
        /// unnamed.
        /// </summary>
        private void BuildBindingMap() {
            _bindingsMap = new BindingMap();
            _propNames = new Dictionary<string, string>();
            _propTypes = new Dictionary<string, string>();
            var nsMan = new System.Xml.XmlNamespaceManager(_formDef.DefinitionXml.NameTable);

            var bindings = _formDef.DefinitionXml.SelectNodes("/root/Form/DataBindings/item/DataBinding", nsMan);
            if (null == bindings) return;

            foreach (System.Xml.XmlElement binding in bindings) {
                if (null == binding)
                    continue;
                // Binding and ElementId are required children; a DataBinding lacking either throws
                // NullReferenceException on InnerText and faults the init task.
                string path = binding.SelectSingleNode("Binding", nsMan).InnerText;
                string elementId = binding.SelectSingleNode("ElementId", nsMan).InnerText;

                var displayLabel = binding.SelectSingleNode("DisplayLabel", nsMan);
                if (displayLabel != null && !_propNames.ContainsKey(path))
                    _propNames.Add(path, displayLabel.InnerText);

                var typeNode = binding.SelectSingleNode("Type", nsMan);
                if (typeNode != null && !_propTypes.ContainsKey(path))
                    _propTypes.Add(path, typeNode.InnerText);

                _bindingsMap.ElementToProperty.Add(elementId, path);
            }
            var labeledControls = _formDef.DefinitionXml.SelectNodes("//item/LabeledControl", nsMan);
            foreach (System.Xml.XmlElement control in labeledControls) {
                if (control == null)
                    continue;
                string path = control.SelectSingleNode("Binding", nsMan).InnerText;
                var displayLabel = control.SelectSingleNode("DisplayLabel", nsMan);
                if (displayLabel != null && !_propNames.ContainsKey(path)) {
                    string displayLabelText = displayLabel.InnerText;
                    // Strips a trailing colon and anything after it: "Priority: " trims to
                    // "Priority:", which ends with ':', so Substring up to the last ':' gives
                    // "Priority".
                    displayLabelText = displayLabelText.TrimEnd().EndsWith(":") ? displayLabelText.Substring(0, displayLabelText.LastIndexOf(':')) : displayLabelText;
                    _propNames.Add(path, displayLabelText);
                }
            }
        }

        /// <summary>
        /// Creates one LabeledControlVM per LabeledControl in the top-level panel's children, in
        /// document order.
        /// </summary>
        private void BuildControls() {
            PropertyEditors = new List<LabeledControlVM>();
            var nsMan = new System.Xml.XmlNamespaceManager(_formDef.DefinitionXml.NameTable);

            var bindings = _formDef.DefinitionXml.SelectNodes("/root/Form/Controls/item/Panel/Children/item/LabeledControl", nsMan);
            if (bindings == null) return;

            foreach (System.Xml.XmlElement binding in bindings) {
                if (null == binding)
                    continue;
                string elementId = binding.SelectSingleNode("ElementId", nsMan).InnerText;
                string displayLabel = binding.SelectSingleNode("Label/Label/DisplayLabel", nsMan).InnerText;
                // The editor type is the element name of Control's first child, for example a
                // TextBox element gives "TextBox".
                string type = binding.SelectSingleNode("Control", nsMan).ChildNodes[0].Name;
                var control = new LabeledControlVM(elementId) {
                    DisplayLabel = displayLabel.TrimEnd().EndsWith(":") ? displayLabel.Substring(0, displayLabel.LastIndexOf(':')) : displayLabel,
                    Type = type,
                    ValueBinding = _bindingsMap.CreateElementBinding(elementId)
                };
                var typeNode = binding.SelectSingleNode("Control/ListItems", nsMan);
                if (null != typeNode)
                    control.ListItemsRaw = typeNode.InnerText;
                PropertyEditors.Add(control);
            }
            // These notifications are raised from the background init task, not from the UI
            // thread.
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => PropertyEditors));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => PropertyWithValues));
        }
        public List<LabeledControlVM> PropertyEditors { get; set; }

        private void CreateCommands() {
            SaveCmd = new ObservableCommand(SaveCmdCanExecute, SaveCmdExecute, IssueViewModel, CommandIds.Save);
            RevertCmd = new ObservableCommand(RevertCmdCanExecute, RevertCmdExecute, IssueViewModel, CommandIds.Reload);
            AddCommentCmd = new ObservableCommand(AddCommentCmdCanExecute, AddCommentCmdExecute, IssueViewModel, CommandIds.AddComment);
            AddAttachmentCmd = new ObservableCommand(AddAttachmentCmdCanExecute, AddAttachmentCmdExecute, IssueViewModel, CommandIds.AddAttachment);
            CaptureAttachmentCmd = new ObservableCommand(CaptureAttachmentCmdCanExecute, CaptureAttachmentCmdExecute, IssueViewModel, CommandIds.CaptureAttachment);
            ReloadAttachmentsCmd = new ObservableCommand(ReloadAttachmentsCmdCanExecute, ReloadAttachmentsCmdExecute, IssueViewModel, CommandIds.ReloadAttachments);
            WfTransitCmd = new ObservableCommand(WfTransitCmdCanExecute, WfTransitCmdExecute, IssueViewModel, CommandIds.TransitIssueState);
        }

        public ObservableCollection<LabeledControlVM> PropertyWithValues{ get {
            return _propertyWithValues;
        } }

        public bool HasWorkflowDefined { get {
            // True only when a workflow exists and the issue has already been saved once.
            return null != _wfDef && !IssueViewModel.IsNew;
        } }

        public string DefaultTransition{ get {
            return null == _defaultTransition ? string.Empty : _defaultTransition.ToString();
        } }

        public string DefaultTransitionTooltip { get {
            // Names only the first end state of the default transition.
            return null == _defaultTransition ? string.Empty : string.Format(LocalizedStrings.IssueFormVm_TransitToState_0, _defaultTransition.End[0]);
        } }

        public Thickness DefTransitBtnMargin { get {
            // Leaves a 10-unit right gap for the other-transitions dropdown when it is shown.
            return HasOtherTransitions
                ? new Thickness(0, 0, 10, 0)
                : new Thickness(0, 0, 0, 0);
        } }

        public ObservableCollection<WfStateListItem> OtherTransitions { get {
            return _otherTransitions;
        } }

        /// <summary>
        /// With unsaved changes the user must agree to save first; answering No or a failed save
        /// aborts with false. After a successful transition the audit trail, transition lists and
        /// rendered page are refreshed in that order.
        /// </summary>
        public bool WfTransitToState(Transition stTrans) {
            if (IssueViewModel.CanSave) {
                MessageBoxResult msgRes = MsgProvider.MsgBox(LocalizedStrings.IssueFormVm_unsaved_changes_issue_saved_before_state_transition, LocalizedStrings.IssueFormVm_Workflow,
                                  MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (MessageBoxResult.Yes != msgRes || !Save(false)) return false;
            }
            
            if (!IssueViewModel.WorkflowTransit(stTrans)) return false;

            AuditTrailVm.UpdateAuditTrail();
            UpdateStatusTransitions();
            WebNavigate();
            return true;
        }

        private void UpdateStatusTransitions() {
            // Without a workflow the transition state is left untouched and no notifications are
            // raised.
            if (null == _wfDef) return; //No workflow defined
            _defaultTransition = null;

            // Removes one item at a time from the front, so each removal raises its own Remove
            // notification rather than a single Reset.
            for (int i = 0, count = _otherTransitions.Count; i < count; i++)
            {
                _otherTransitions.RemoveAt(0);
            }

            // With no issue loaded the lists stay empty, but the bound properties are still
            // re-announced so the view clears.
            if (null == _issueViewModel || null == _issueViewModel.Issue) {
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DefaultTransition));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DefaultTransitionTooltip));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OtherTransitions));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasWorkflowDefined));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasOtherTransitions));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DefTransitBtnMargin));
                return;
            }

            // An empty status is seeded from the uninitialised state's name when that state
            // exists, else from the first start state; an uninitialised state with an empty name
            // leaves the status empty.
            if (string.IsNullOrEmpty(_issueViewModel.Status)) {
                if (null != _wfDef.UninitializedState) {
                    if (!string.IsNullOrEmpty(_wfDef.UninitializedState.Name))
                        _issueViewModel.Status = _wfDef.UninitializedState.Name;
                } else if (_wfDef.StartStates.Any())
                    _issueViewModel.Status = _wfDef.StartStates[0];
            }
            List<string> statusNames = _wfDef.States.Select(s => s.Name).ToList();

            // Candidate transitions start at the current status, or at any start state while the
            // status is still empty. Example: status "Open" with Open to Review, Open to Closed
            // and Review to Closed yields the first two.
            List<Transition> trans = _wfDef.Transitions.Where(t => string.IsNullOrEmpty(_issueViewModel.Status) ? _wfDef.StartStates.Contains(t.Start) : t.Start == _issueViewModel.Status).ToList();
            if (!trans.Any()) {
                trans = _wfDef.StartTransitions;
                // When neither list yields a transition the method returns without raising any
                // property notifications.
                if (!trans.Any()) return;
            }

            // The first candidate becomes the default button action and is removed from the
            // working list so it is not listed again among the others.
            _defaultTransition = trans[0];
            trans.Remove(_defaultTransition);

            foreach (Transition st in trans)
                _otherTransitions.Add(new WfStateListItem(this, st));

            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DefaultTransition));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DefaultTransitionTooltip));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => OtherTransitions));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasWorkflowDefined));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HasOtherTransitions));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DefTransitBtnMargin));
        }

        public bool HasDefTransition { get {
            return HasWorkflowDefined && null != _defaultTransition;
        } }
        public bool HasOtherTransitions { get {
            return HasWorkflowDefined && _otherTransitions.Any();
        } }

        public string HtmlFormPath { get; private set; }

        private void WebNavigate() {
            if (_issueViewModel == null || null == _web) return;
            // True when the workflow has a state whose name equals the current status, regardless
            // of who the issue is assigned to.
            bool assignedToMe = (_wfDef != null && _wfDef.States.FirstOrDefault(s => s.Name.Equals(_issueViewModel.Status)) != null);
            var classObj = _issueViewModel.IssuesListViewModel.SelectedClass == null ? null : _issueViewModel.IssuesListViewModel.SelectedClass.Object; 
            // Backslashes are turned into forward slashes before navigation, so
            // "C:\temp\form.html" becomes "C:/temp/form.html".
            HtmlFormPath = _issueViewModel.IssuesListViewModel.FormBuilder.BuildFormPage(_formDef, _issueViewModel.Issue, classObj, assignedToMe).Replace ('\\', '/');
            _web.Navigate(HtmlFormPath);

        }

        private readonly PropertyChangedEventHandler _modelPropertyChanged;
        /// <summary>
        /// Only CanSave changes matter; Save and Revert re-query CanExecute on the application
        /// dispatcher so the notification reaches the UI thread.
        /// </summary>
        private void issueViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            if (e.PropertyName == PropertySupport.ExtractPropertyName<bool>(() => IssueViewModel.CanSave)) {
                if (null != IssueViewModel) IssueViewModel.IssuesListViewModel.CurrentApp.Dispatcher.Invoke(() => {
                    SaveCmd.RaiseCanExecuteChanged();
                    RevertCmd.RaiseCanExecuteChanged();
                });
            }
        }

        private string _commentToAdd;
        private bool _attachmentsSelected;
        private bool _propertiesSelected;
        private bool _commentsSelected;
        private bool _auditTrailSelected;
        
        public string CommentToAdd {
            get { return _commentToAdd; }
            // The setter relies on AddCommentCmd, which exists only after IssueViewModel has been
            // set.
            set { _commentToAdd = value; OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CommentToAdd)); AddCommentCmd.RaiseCanExecuteChanged(); }
        }

        /// <summary>
        /// Returns true when the image path is cached or resolved now; an empty path from
        /// FormBuilder returns false and is not cached, so the next call tries again.
        /// </summary>
        public bool GetStaticImage(string imageId) {
            if (!_imageSync.ContainsKey(imageId)) _imageSync[imageId] = new object();
            lock (_imageSync[imageId]) {
                if (_imagePaths.ContainsKey(imageId)) return true;
                string localPath = _issueViewModel.IssuesListViewModel.FormBuilder.GetImagePath(imageId);
                if (String.IsNullOrEmpty(localPath)) return false;
                _imagePaths[imageId] = localPath;
            }
            return true;
        }

        public void UpdateInstance() {
            try {
                // Calls the page's "blur" script before reading _changedInstance; any failure,
                // including _web being null, is logged and the merge continues.
                _web.InvokeScript("blur");
            }
            catch (Exception e) {
                MsgProvider.LogMessage("Failed to invoke 'blur' script", LogSeverity.Error, false, e);
            }

            string rowsCn;
            ArrayList gridItems;

            // With no pending change there is nothing to merge, and the issue's properties stay as
            // they are.
            if (null == _changedInstance) return;
            foreach (var item in _changedInstance.properties) {
                if (item.Key == "_CreatedDate")
                    continue;
                // The creation date is never overwritten, and the modification date is replaced by
                // the current local time in round-trip "o" format instead of the edited value.
                if (item.Key == "_ModifiedDate")
                    IssueViewModel.Issue.Instance.properties[item.Key] = DateTime.Now.ToString("o");
                else {
                    // For a new issue, null or empty values are not written, so unset fields stay
                    // absent from the property bag.
                    if (IssueViewModel.IsNew && (item.Value == null || String.Empty == item.Value as string ))
                    {
                        continue;
                    }
                    IssueViewModel.Issue.Instance.properties[item.Key] = item.Value;
                    rowsCn = IssueViewModel.Issue.GridItemsClass;
                    // The grid class falls back to the first grid row's class; with neither, only
                    // the scalar property is copied. The grid merge below repeats for every copied
                    // property.
                    if (string.IsNullOrEmpty(rowsCn) && GridInstances.Any()) rowsCn = GridInstances.FirstOrDefault().className;
                    if (string.IsNullOrEmpty(rowsCn)) continue;
                    gridItems = null;
                    if (IssueViewModel.Issue.Instance.properties.ContainsKey(rowsCn))
                        gridItems = IssueViewModel.Issue.Instance.properties[rowsCn] as ArrayList;
                    if (null == gridItems) gridItems = new ArrayList();
                    UpdateFromGrid(gridItems, GridInstances);
                    IssueViewModel.Issue.Instance.properties[rowsCn] = gridItems;
                }
            }
        }

        /// <summary>
        /// Walks GridInstances and merges each row into the issue's list of row dictionaries,
        /// matching on "id" without regard to case; unmatched rows that have properties are
        /// appended as new dictionaries.
        /// </summary>
        private void UpdateFromGrid(ArrayList origGrid, List<Instance> rowInstances) {
            Dictionary<string, object> origRow;
            foreach (Instance instance in GridInstances) {
                origRow = null;
                foreach (Dictionary<string, object> tmpOrigRow in origGrid) {
                    if (String.Equals(instance.instanceId, tmpOrigRow["id"].ToString(), StringComparison.OrdinalIgnoreCase)) {
                        origRow = tmpOrigRow;
                        break;
                    }
                }
                if (origRow == null && instance.properties.Count > 0) {
                    origRow = new Dictionary<string, object>();
                    origGrid.Add(origRow);
                }
                // Skips copying when the stored row is the instance's own dictionary, since
                // copying would enumerate and write the same object.
                if (!ReferenceEquals(origRow, instance.properties)) {
                    foreach (var kv in instance.properties) {
                        // A key is written when the row already has it or the value is non-empty:
                        // row {id:"A", Qty:"5"} merged with {id:"a", Qty:"", Note:""} sets Qty to
                        // "" and adds no Note.
                        if (origRow.ContainsKey(kv.Key) || (kv.Value != null && !String.IsNullOrEmpty(kv.Value.ToString())))
                            origRow[kv.Key] = kv.Value;
                    }
                }
            }
        }

        /// <summary>
        /// Returns false at the first required control whose bound property is missing, null, or
        /// whose ToString is empty; controls without an ElementId or without a mapped binding are
        /// not checked.
        /// </summary>
        private bool ValidateRequiredProps() {
            var nsMan = new System.Xml.XmlNamespaceManager(_formDef.DefinitionXml.NameTable);

            // Any control element under the panel's children counts when its IsRequired text is
            // exactly "true".
            var requredProps = _formDef.DefinitionXml.SelectNodes("/root/Form/Controls/item/Panel/Children/item/*/IsRequired[text()='true']", nsMan);

            foreach (System.Xml.XmlNode requredProp in requredProps) {
                var elementIdNode = requredProp.ParentNode.SelectSingleNode("./ElementId");
                if (null == elementIdNode)
                    continue;
                string elementId = elementIdNode.InnerText;
                if (_bindingsMap.ElementToProperty.ContainsKey(elementId)) {
                    string propName = _bindingsMap.ElementToProperty[elementId];
                    if (!IssueViewModel.Issue.Instance.properties.ContainsKey(propName)
                        || null == IssueViewModel.Issue.Instance.properties[propName]
                        || string.Empty == IssueViewModel.Issue.Instance.properties[propName].ToString()) {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Merges pending edits, validates, then saves; isClosing returns right after a successful
        /// save and skips the UI refresh, while a failed save still refreshes commands and returns
        /// false.
        /// </summary>
        public bool Save(bool isClosing) {
            UpdateInstance();
            if (!ValidateRequiredProps()) {
                MsgProvider.MsgBox(LocalizedStrings.IssueFormVm_SaveCmdExecute_Not_all_required_fields_are_filled_out_, LocalizedStrings.IssueFormVm_SaveCmdExecute_Save_Issue,
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            // Captured before SaveChanges so the workflow refresh below runs only when the issue
            // was new at save time.
            var isNew = IssueViewModel.IsNew;
            bool result = IssueViewModel.SaveChanges();
            if (!result)
                MsgProvider.MsgBox(LocalizedStrings.IssueFormVm_SaveCmdExecute_Failed_to_save_the_changes, LocalizedStrings.IssueFormVm_SaveCmdExecute_Save_Issue, MessageBoxButton.OK, MessageBoxImage.Error);
            else if (isClosing)
                return true;
            SaveCmd.RaiseCanExecuteChanged();
            RevertCmd.RaiseCanExecuteChanged();
            AddCommentCmd.RaiseCanExecuteChanged();
            CaptureAttachmentCmd.RaiseCanExecuteChanged();
            ReloadAttachmentsCmd.RaiseCanExecuteChanged();
             
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CanEditComments));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CanEditAttachments));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.NotSaved));
            AuditTrailVm.UpdateAuditTrail();
            // A first save of an issue under a workflow recomputes transitions and re-renders the
            // page.
            if (_wfDef != null && isNew) {
                UpdateStatusTransitions();
                WebNavigate();
            }
            return result;
        }

        public void SaveCmdExecute(object parameter) {
            Save(false);
        }

        /// <summary>
        /// Comments, attachments and NotSaved all turn on IsNew, so they change only after the
        /// first successful save.
        /// </summary>
        public bool CanEditComments {
            get {
                return IssueViewModel.IsNew ? false : true;
            }
        }

        public bool CanEditAttachments {
            get {
                return IssueViewModel.IsNew ? false : true;
            }
        }

        public bool NotSaved {
            get {
                return IssueViewModel.IsNew ? true : false;
            }
        }

        public bool ReloadAttachmentsCmdCanExecute(object parameter) {
            return IssueViewModel != null && !IssueViewModel.IsNew;
        }

        public void ReloadAttachmentsCmdExecute(object parameter) {
            IssueViewModel.ScheduleReloadAttachments();
        }

        public bool SaveCmdCanExecute(object parameter) {
            return IssueViewModel != null && IssueViewModel.CanSave;
        }

        public void RevertCmdExecute(object parameter) {

        }

        public bool RevertCmdCanExecute(object parameter) {
            return IssueViewModel != null && IssueViewModel.HaveEditingChanges && !IssueViewModel.IsNew;
        }

        /// <summary>
        /// Re-checks CanExecute, then clears the text through the property so the command disables
        /// itself.
        /// </summary>
        public void AddCommentCmdExecute(object parameter) {
            if (AddCommentCmdCanExecute(parameter)) {
                IssueViewModel.AddComment(CommentToAdd);
                CommentToAdd = "";
            }
        }

        public bool AddCommentCmdCanExecute(object parameter) {
            return !string.IsNullOrEmpty(CommentToAdd) && IssueViewModel != null && !IssueViewModel.IsNew;
        }

        /// <summary>
        /// The tab selection flags are plain storage and raise no PropertyChanged.
        /// </summary>
        public bool AttachmentsSelected {
            get {
                return _attachmentsSelected;
            }
            set {
                _attachmentsSelected = value;
            }
        }

        public bool PropertiesSelected {
            get {
                return _propertiesSelected;
            }
            set {
                _propertiesSelected = value;
            }
        }

        public bool CommentsSelected {
            get {
                return _commentsSelected;
            }
            set {
                _commentsSelected = value;
            }
        }

        public bool AuditTrailSelected {
            get {
                return _auditTrailSelected;
            }
            set {
                _auditTrailSelected = value;
            }
        }

        /// <summary>
        /// Opens the file with shared read access. Supported images, when editing is allowed, go
        /// through ImageEditor first; if the editor returns nothing without being cancelled, the
        /// file is attached unedited. A cancelled edit attaches nothing but still returns true.
        /// With a binding, commandResult receives the attached bytes as base64.
        /// </summary>
        internal bool Attach(string filePath, bool allowEditImage, out string commandResult, string caption = null, string binding = null) {
            Stream istream = null;
            commandResult = null;
            string attachedFileName = Path.GetFileName(filePath);
            try {
                istream = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            }
            catch (Exception fileException) {
                MsgProvider.LogMessage("Cannot open file " + attachedFileName, LogSeverity.Error, false, fileException);
                MsgProvider.MsgBox(string.Format(LocalizedStrings.FileNotAccessibleError, attachedFileName), LocalizedStrings.IssueViewModel_AddAttachment_Failed_to_create_attachment, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            byte[] imageBuf = null;
            // The extension is lower-cased and prefixed with "*" to match the pattern list, so
            // "Photo.PNG" is looked up as "*.png".
            if (allowEditImage && ImageHelper.SupportedImgExt.ToList().Contains("*" + System.IO.Path.GetExtension(attachedFileName).ToLower())) {
                var image = new BitmapImage();
                try {
                    image.BeginInit();
                    image.CacheOption = BitmapCacheOption.None;
                    image.StreamSource = istream;
                    image.EndInit();
                }
                catch (Exception convertException) {
                    MsgProvider.LogMessage("Cannot convert file " + attachedFileName + " to image", LogSeverity.Error, false, convertException);
                    MsgProvider.MsgBox(LocalizedStrings.IncorrectImageFormat, LocalizedStrings.IssueViewModel_AddAttachment_Failed_to_create_attachment, MessageBoxButton.OK, MessageBoxImage.Error);
                    istream.Close();
                    istream = null;
                    return false;
                }
                imageBuf = Controls.ImageEditor.EditImage(image);
                if (imageBuf == null && !ImageEditor.Cancelled) {
                    allowEditImage = false;
                    // Rewinds the stream, which the image decode may have advanced, so the raw
                    // read below starts at byte zero.
                    istream.Position = 0;
                    MsgProvider.MsgBox(string.Format(LocalizedStrings.CannotSaveImageChangesError, attachedFileName), LocalizedStrings.IssueFormVm_SaveCmdExecute_Failed_to_save_the_changes, MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            // Reached when editing was not allowed, the file is not a supported image, or the
            // editor failed; reads the whole file into one buffer whose size is the stream length
            // cast to int.
            if (imageBuf == null && !allowEditImage) { // Attach file as is
                imageBuf = new byte[istream.Length];
                try {
                    istream.Read(imageBuf, 0, (int)istream.Length);
                }
                catch (Exception readException) {
                    MsgProvider.LogMessage("Cannot read file " + attachedFileName, LogSeverity.Error, false, readException);
                    MsgProvider.MsgBox(string.Format(LocalizedStrings.FileNotAccessibleError, attachedFileName), LocalizedStrings.IssueViewModel_AddAttachment_Failed_to_create_attachment, MessageBoxButton.OK, MessageBoxImage.Error);
                    istream.Close();
                    istream = null;
                    return false;
                }
            }
            istream.Close();
            istream = null;
            if (null != imageBuf) {
                string attachName = GetAvailableAttachName(attachedFileName);
                if (!string.IsNullOrEmpty(attachName))
                    IssueViewModel.AddAttachment(attachName, caption, imageBuf, binding);
                else {
                    MsgProvider.LogMessage("Cannot add attachment " + attachedFileName, LogSeverity.Error, false, null);
                    MsgProvider.MsgBox(LocalizedStrings.IssueFormVm_AddAttachmentCmdExecute_Failed_to_create_the_attachment_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }
                if (!string.IsNullOrEmpty(binding)) {
                    string ext = System.IO.Path.GetExtension(attachedFileName).ToLower();
                    // Drops the leading dot of the extension, so ".png" is passed as "png".
                    commandResult = ImageHelper.ToBase64(imageBuf, ext.Remove(0,1));
                }
            }
            return true;
        }

        /// <summary>
        /// Re-opens the file picker after each failed attach; an empty selection, such as a
        /// cancelled dialog, ends the loop.
        /// </summary>
        public void AddAttachmentCmdExecute(object parameter) {
            while (true) {
                string filePath = IssueViewModel.IssuesListViewModel.SelectFileProvider.SelectFile(LocalizedStrings.IssueFormVm_AddAttachmentCmdExecute_Select_document_to_attach, LocalizedStrings.IssueFormVm_AddAttachmentCmdExecute_All_Files, new List<string> { "*.*" });
                if (string.IsNullOrEmpty(filePath)) return;
                string fileName = null;
                if (Attach(filePath,true, out fileName)) 
                    break;
            }
        }

        public bool AddAttachmentCmdCanExecute(object parameter) {
            return IssueViewModel != null && !IssueViewModel.IsNew;
        }

        /// <summary>
        /// "12" gives 12; "x", an empty string or null give null.
        /// </summary>
        public static int? NullableTryParseInt32(string text) {
            int val;
            return int.TryParse(text, out val) ? (int?)val : null;
        }

        /// <summary>
        /// Returns the name unchanged when no existing attachment starts with the same base name
        /// and ends with the same extension. Otherwise takes the text after the last '_' of each
        /// match, keeps the numeric ones and uses the highest plus one, or 1: "photo.png" beside
        /// "photo.png" and "photo_2.png" becomes "photo_3.png". Null input gives null; an exception
        /// is logged and also gives null.
        /// </summary>
        public string GetAvailableAttachName(string attachedFileName) {
            string attachExt = Path.GetExtension(attachedFileName);
            string attachName = Path.GetFileNameWithoutExtension(attachedFileName);
            if (null == attachName || null == attachExt) return null;
            try {
                var existingNames = IssueViewModel.Attachments.Where(at => at.FileName.StartsWith(attachName) && at.FileName.EndsWith(attachExt)).Select(at => Path.GetFileNameWithoutExtension(at.FileName));
                if (!existingNames.Any()) return attachedFileName;
                var existingIndexes = existingNames.Select(name => name.Split('_').Last()).Select(strIdx => NullableTryParseInt32(strIdx)).Where(idx => idx.HasValue).ToList();
                int? lastIdx = (existingIndexes.Any() ? existingIndexes.Max() + 1 : 1);
                return attachName + '_' + lastIdx + attachExt;
            }
            catch (Exception getNameException) {
                MsgProvider.LogMessage("Failed to generate attachment name", LogSeverity.Error, false, getNameException);
                return null;
            }
        }

        /// <summary>
        /// The captured image goes straight into the editor; a null result, whether cancelled or
        /// failed, adds nothing, and the attachment name is derived from ImageProvider.ImageName.
        /// </summary>
        public void CaptureAttachmentCmdExecute(object parameter) {
            byte[] imageBuf = IssuesPresentation.Controls.ImageEditor.EditImage(ImageProvider.GetImage());
            if (null != imageBuf) {
                string attachName = GetAvailableAttachName(ImageProvider.ImageName);
                if (!string.IsNullOrEmpty(attachName))
                    IssueViewModel.AddAttachment(attachName, string.Empty, imageBuf);
                else MsgProvider.MsgBox(LocalizedStrings.IssueFormVm_CaptureAttachmentCmdExecute_Failed_to_create_the_attachment_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public bool CaptureAttachmentCmdCanExecute(object parameter) {
            return ImageProvider != null && ImageProvider.CanProvideImage && IssueViewModel != null && !IssueViewModel.IsNew;
        }

        /// <summary>
        /// Runs only the default transition; a false result shows an error naming its first end
        /// state.
        /// </summary>
        public void WfTransitCmdExecute(object parameter) {
            if (null == _defaultTransition) return;
            if (!WfTransitToState(_defaultTransition))
                MsgProvider.MsgBox(string.Format(LocalizedStrings.IssueFormVm_FailedTransitToState_0, _defaultTransition.End[0]), LocalizedStrings.Error,
                    MessageBoxButton.OK, MessageBoxImage.Error);
        }

        public bool WfTransitCmdCanExecute(object parameter) {
            return HasDefTransition;
        }
    }
}
