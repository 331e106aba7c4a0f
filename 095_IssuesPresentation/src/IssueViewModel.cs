/*
 * Wraps one Issue for a WPF view, reading and writing its fields through the issue's
 * Instance.properties map and raising change notifications so bound controls refresh. The
 * constructor starts background fetches of the form and workflow definitions, and later calls
 * block on those results when building an IssueFormVm for a modal IssueEditForm; each command
 * opens that form with a different section selected. Attachments are built lazily under a lock,
 * while comments, new attachments and deletions run on background tasks that toggle the loading
 * flags. SaveChanges either creates the issue on the server or updates it, and WorkflowTransit can
 * ask for a note, then applies a state change and pushes it.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using IssuesPresentation.Controls;
using IssuesPresentation.FormRender;
using IssuesPresentation.Utils;
using IssuesProvider;
using ProjectWise.Integrations.Common.Utils;
using static IssuesProvider.IrsClient;
using IssuesProvider.IrsModel;

namespace IssuesPresentation
{
  public class IssueViewModel : PropertyObservable
  {
    #region Member variables
    private Issue _issue;
    protected List<ContextMenuItem> _contextMenuItems;
    /// <summary>
    /// Both definition tasks start in the constructor, so reading the issue's definitions overlaps
    /// with UI setup; every later .Result blocks the caller until the fetch ends and rethrows its
    /// failure wrapped in an AggregateException.
    /// </summary>
    private readonly Task<FormDefinition> _formDefinition;
    private readonly Task<Workflow> _workflowDefinition;

    private readonly IssuesListViewModel _issuesListVm;

    private IssueFormVm _issueFormVm;
    private bool _isNew;
    private bool _isModified;
    private bool _haveEditingChanges;
    private List<AttachmentViewModel> _attachments;
    /// <summary>
    /// Lock object that keeps two threads from building the attachment list at the same time.
    /// </summary>
    private readonly object _attachmentsSync = new object();
    private bool _attachmentsLoading;
    private bool _commentsLoading;
    private IEnumerable<Comment> _comments;
    private IEnumerable<Comment> _allComments;
    #endregion

    public IssueViewModel(Issue issue, IssuesListViewModel ilvm)
    {
      _issue = issue;
      _issuesListVm = ilvm;
      _formDefinition = Task.Factory.StartNew(() => _issue.FormDefinition);
      _workflowDefinition = Task.Factory.StartNew(() => _issue.WorkflowDefinition);
      // Runs from the constructor, so the capture item is added only if an image provider exists
      // when this object is built.
      UpdateContextMenu();
    }

    public IssuesListViewModel IssuesListViewModel { get { return _issuesListVm; } }

    public List<ContextMenuItem> ContextMenuItems { get { return _contextMenuItems; } }

    #region Issue methods



    protected virtual void UpdateContextMenu()
    {
      // The menu is rebuilt as a new list rather than changed in place, and the notification at
      // the end lets bindings pick up the new instance.
      _contextMenuItems = new List<ContextMenuItem>
      {
        new ContextMenuItem
        {
          Name = LocalizedStrings.IssueViewModel_UpdateContextMenu_Open___,
          Parameter = this,
          ItemCommand = new ObservableCommand(EditCmdCanExecute, EditCmdExecute, this, CommandIds.Edit)
        },
        ContextMenuItem.Separator,
        new ContextMenuItem
        {
          Name = LocalizedStrings.IssueViewModel_UpdateContextMenu_Show_Attachments___,
          Parameter = this,
          ItemCommand = new ObservableCommand(AttachmentsCmdCanExecute, AttachmentsCmdExecute, this, CommandIds.AddComment),
        },
        new ContextMenuItem
        {
          Name = LocalizedStrings.IssueViewModel_UpdateContextMenu_Show_Comments___,
          Parameter = this,
          ItemCommand = new ObservableCommand(CommentsCmdCanExecute, CommentsCmdExecute, this, CommandIds.AddComment),
        },
        ContextMenuItem.Separator,
        new ContextMenuItem
        {
          Name = LocalizedStrings.IssueViewModel_UpdateContextMenu_Fit_to_view,
          Parameter = this,
          ItemCommand = new ObservableCommand(LocateCmdCanExecute, LocateCmdExecute, this, CommandIds.LocateInApplication)
        }
      };

      if (_issuesListVm.ImageProvider != null)
      {
        _contextMenuItems.Add(new ContextMenuItem
        {
          Name = LocalizedStrings.IssueViewModel_UpdateContextMenu_Capture_the_screen___,
          Parameter = this,
          ItemCommand = new ObservableCommand(AddViewImageCmdCanExecute, AddViewImageCmdExecute, this, CommandIds.CaptureAttachment)
        });
      }
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
    }

    public void EditIssue()
    {
      try
      {
        // A new issue has no server copy yet, so only existing issues are refreshed before
        // editing.
        if (!IsNew)
          Issue.Reload();
        var model = new IssueFormVm(_formDefinition.Result, _workflowDefinition.Result){ PropertiesSelected = true, ImageProvider = _issuesListVm.ImageProvider };
        var issueForm = new IssueEditForm(model);
        model.IssueViewModel = this;
        // Closed and AssignedTo are captured before the modal dialog so the values after it closes
        // can be compared with them.
        bool? isClosed = Closed;
        string currAssignedTo = AssignedTo;
        issueForm.ShowDialog();

        // A change counts here only if the current user is the old or the new assignee; for
        // example, moving an issue from "A" to "B" triggers a reload when the current user is "A"
        // but not when it is "C".
        bool assignedChanged = currAssignedTo != AssignedTo && (currAssignedTo == IssuesListViewModel.CurrentUserFullName || AssignedTo == IssuesListViewModel.CurrentUserFullName);
        // The list is reloaded because closing an issue or changing who it is assigned to can
        // change which issues the list shows.
        if (isClosed != Closed || assignedChanged)
          IssuesListViewModel.ReloadCmdExecute(null);
      }
      catch (Exception ex)
      {
        IssuesProvider.IrsClient.MsgProvider.LogMessage("", IssuesProvider.LogSeverity.Error, false, ex);
        IssuesProvider.IrsClient.MsgProvider.MsgBox(LocalizedStrings.FailedToEditIssue, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
      }
    }

    public void EditCmdExecute(object parameter) { EditIssue(); }

    public bool EditCmdCanExecute(object parameter) { return true; }

    public void LocateCmdExecute(object parameter) { }

    public bool LocateCmdCanExecute(object parameter) { return true; }

    public void AddViewImageCmdExecute(object parameter)
    {
      try
      {
        // Opens on the attachments section, and the Loaded handler below starts a capture with a
        // null parameter.
        var model = new IssueFormVm(_formDefinition.Result, _workflowDefinition.Result){ AttachmentsSelected = true, ImageProvider = _issuesListVm.ImageProvider };
        var issueForm = new IssueEditForm(model);
        // start screenshot and wait to be in UI before
        // show modal
        issueForm.Loaded += (s, e) => model.CaptureAttachmentCmdExecute(null);

        model.IssueViewModel = this;
        issueForm.ShowDialog(); 
      }
      catch (Exception ex)
      {
        MsgProvider.LogMessage("", LogSeverity.Error, false, ex);
        MsgProvider.MsgBox(LocalizedStrings.FailedToEditIssue, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
      }
    }

    public bool AddViewImageCmdCanExecute(object parameter) { return _issuesListVm.ImageProvider != null && _issuesListVm.ImageProvider.CanProvideImage; }

    public void DeleteCmdExecute(object parameter)
    {
      // The list is reloaded after the delete so the deleted issue drops out of it.
      _issuesListVm.Project.DeleteIssue(_issue);
      _issuesListVm.ReloadCmdExecute(_issuesListVm);
    }

    public bool DeleteCmdCanExecute(object parameter) { return true; }

    public void CommentsCmdExecute(object parameter)
    {
      try
      {
        var model = new IssueFormVm(_formDefinition.Result, _workflowDefinition.Result){ CommentsSelected = true, ImageProvider = _issuesListVm.ImageProvider };
        var issueForm = new IssueEditForm(model);
        model.IssueViewModel = this;
        issueForm.ShowDialog();
      }
      catch (Exception ex)
      {
        MsgProvider.LogMessage("", LogSeverity.Error, false, ex);
        MsgProvider.MsgBox(LocalizedStrings.FailedToEditIssue, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
      }
    }

    public bool CommentsCmdCanExecute(object parameter) { return true; }

    public void AttachmentsCmdExecute(object parameter)
    {
      try
      {
        var model = new IssueFormVm(_formDefinition.Result, _workflowDefinition.Result) { AttachmentsSelected = true, ImageProvider = _issuesListVm.ImageProvider };
        var issueForm = new IssueEditForm(model);
        model.IssueViewModel = this;
        issueForm.ShowDialog();
      }
      catch (Exception ex)
      {
        MsgProvider.LogMessage("", LogSeverity.Error, false, ex);
        MsgProvider.MsgBox(LocalizedStrings.FailedToEditIssue, LocalizedStrings.Error,MessageBoxButton.OK, MessageBoxImage.Hand);
      }
    }

    /// <summary>
    /// Closed is nullable, so attachments can also be opened when the closed state is unknown
    /// (null); only a definite true disables the command.
    /// </summary>
    public bool AttachmentsCmdCanExecute(object parameter) { return Closed != true; }

    /// <summary>
    /// Built once on first read and cached; the dialog commands above each create their own
    /// separate IssueFormVm instead of using this one.
    /// </summary>
    public IssueFormVm IssueFormVm
    {
      get
      {
        if (null == _issueFormVm)
          _issueFormVm = new IssueFormVm(_formDefinition.Result, _workflowDefinition.Result){ IssueViewModel = this, ImageProvider = _issuesListVm.ImageProvider };
        return _issueFormVm;
      }
    }

    #region Issue properties

    public bool IsNew
    {
      get
      {
        return _isNew;
      }
      set
      {
        if (_isNew == value)
          return;
        _isNew = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsNew));
        // CanSave is derived from IsNew, so its notification is raised as well.
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSave));
      }
    }

    public bool IsModified
    {
      get
      {
        return _isModified;
      }
      set
      {
        if (_isModified == value)
          return;
        _isModified = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsModified));
      }
    }

    public bool HaveEditingChanges
    {
      get
      {
        return _haveEditingChanges;
      }
      set
      {
        if (_haveEditingChanges == value)
          return;
        _haveEditingChanges = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveEditingChanges));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSave));
      }
    }


    /// <summary>
    /// True for an unsaved new issue even when nothing has been edited, so it can always be saved
    /// once.
    /// </summary>
    public bool CanSave { get { return HaveEditingChanges || IsNew; } }

    public string ID
    {
      get
      {
        // Returns null when the stored value is not a string.
        return _issue.Instance.properties["_IdNumber"] as string;
      }
    }

    public string Subject
    {
      get
      {
        return _issue.Subject;
      }
      set
      {
        _issue.Subject = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Subject));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SubjectUI));
        IsModified = true;
      }
    }

    public string SubjectUI { get { return string.IsNullOrEmpty(_issue.Subject) ? LocalizedStrings.SubjectEmpty : _issue.Subject; } }

    public string Status
    {
      get
      {
        return _issue.Instance.properties.ContainsKey("Status") ? _issue.Instance.properties["Status"].ToString() : string.Empty;
      }
      set
      {
        // A null value is stored as an empty string, which the getter then returns unchanged.
        _issue.Instance.properties["Status"] = value == null ? string.Empty : value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Status));
        // Closed is notified as well because a status change can go with a change of the closed
        // flag.
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Closed));
        IsModified = true;
      }
    }

    public bool? Closed
    {
      get
      {
        // The value is stored as text; only the exact string "True" maps to true, a missing key or
        // null gives null, and anything else gives false.
        if (_issue.Instance.properties.ContainsKey("Closed") && _issue.Instance.properties["Closed"] != null)
          return _issue.Instance.properties["Closed"].ToString() == "True";
        return null;
      }
      set
      {
        // Null removes the meaning by storing null, which the getter reads back as null; true and
        // false are stored as "True" and "False".
        if(! value.HasValue)
          _issue.Instance.properties["Closed"] = null;
        else
          _issue.Instance.properties["Closed"] = value.Value ? "True" : "False";
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Closed));
        IsModified = true;
      }
    }

    public bool Deleted
    {
      get
      {
        return _issue.Instance.properties["Deleted"].ToString() == "True";
      }
      set
      {
        _issue.Instance.properties["Deleted"] = value ? "True" : "False";
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Deleted));
        IsModified = true;
      }
    }

    public string Model
    {
      get
      {
        object s;
        // TryGetValue leaves s null when the key is missing, and the "as string" cast also gives
        // null for a value that is not a string; the same pattern is used for the properties
        // below.
        _issue.Instance.properties.TryGetValue("_ContainerId", out s);
        return s as string;
      }
    }

    public string AssignedTo
    {
      get
      {
        object s;
        _issue.Instance.properties.TryGetValue("AssignedTo", out s);
        return s as string;
      }
    }

    public string CreatedBy
    {
      get
      {
        object s;
        _issue.Instance.properties.TryGetValue("_CreatedBy", out s);
        return s as string;
      }
    }

    /// <summary>
    /// DateTime.Parse uses the current culture, so the stored text has to be in a format that
    /// culture accepts.
    /// </summary>
    public DateTime DateCreated { get { return DateTime.Parse(_issue.Instance.properties["_CreatedDate"].ToString()); } }
    public DateTime DateModified { get { return DateTime.Parse(_issue.Instance.properties["_ModifiedDate"].ToString()); } }

    public string Priority
    {
      get
      {
        object s;
        _issue.Instance.properties.TryGetValue("Priority", out s);
        return s as string;
      }
    }

    #endregion

    public Issue Issue { get { return _issue; } }

    public List<AttachmentViewModel> Attachments
    {
      get
      {
        // A new issue has no server copy to load attachments from, so null is returned.
        if (IsNew)
          return null;

        lock (_attachmentsSync)
        {
          // The list is built only on first access, or after ScheduleReloadAttachments or
          // DeleteAttachment has cleared it.
          if (null == _attachments)
          {
            // The loading flag stays true until the attachments report that their images are done,
            // through AttachmentPropertyChanged.
            AttachmentsLoading = true;
            _attachments = _issue.Attachments.Select(a => new AttachmentViewModel(this, a)).ToList();
            // Each attachment reports an ImageLoading change here, which recomputes the overall
            // loading flag.
            _attachments.ForEach(a => a.PropertyChanged += AttachmentPropertyChanged);
            // With no attachments, no ImageLoading change will ever arrive, so the flag is cleared
            // at once.
            if (_attachments.Count==0)
              AttachmentsLoading = false;
          }
          return _attachments;
        }
      }
    }

    private void AttachmentPropertyChanged(object sender, PropertyChangedEventArgs e) { if (e.PropertyName == "ImageLoading") UpdateAttachmentsLoading(); }

    /// <summary>
    /// True while at least one attachment still has ImageLoading set; for example, if two of three
    /// are done and one is still loading, the result is true.
    /// </summary>
    internal void UpdateAttachmentsLoading() { AttachmentsLoading = _attachments.Any(att => att.ImageLoading); }

    public bool AttachmentsLoading
    {
      get
      {
        return _attachmentsLoading;
      }
      set
      {
        _attachmentsLoading = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AttachmentsLoading));
      }
    }

    /// <summary>
    /// Set only inside AddAttachment, and no change notification is raised for it.
    /// </summary>
    public bool AttachmentsAdding { get; private set; }

    public bool CommentsLoading
    {
      get
      {
        return _commentsLoading;
      }
      set
      {
        _commentsLoading = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CommentsLoading));
      }
    }

    private void ReloadComments()
    {
      // Runs on a background task, so the property notifications below are raised from a non-UI
      // thread.
      Task.Factory.StartNew(() =>
      {
        CommentsLoading = true;
        // Sorting ascending by DateModified and then reversing gives the newest comment first;
        // LINQ defers the sort until the sequence is enumerated.
        _allComments = _issue.Comments.OrderBy(c => c.DateModified).Reverse();
        // Comments holds only the newest comment, while AllComments holds the full list.
        _comments = _allComments.Take(1);
        CommentsLoading = false;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Comments));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AllComments));
      });
    }

    public IEnumerable<Comment> Comments
    {
      get
      {
        // Null is returned while a load is running; the notifications raised at the end of
        // ReloadComments make bindings read the property again.
        if (CommentsLoading || IsNew)
          return null;

        if (null == _comments)
        {
          // The flag is set before the background load starts, so a second read made before the
          // task runs does not start another load.
          CommentsLoading = true;
          ReloadComments();
        }

        return _comments;
      }
    }

    public IEnumerable<Comment> AllComments
    {
      get
      {
        if (CommentsLoading || IsNew)
          return null;

        if (null == _allComments)
          ReloadComments();

        return _allComments;
      }
    }

    #region manage comments and attachments
    public void AddComment(string comment)
    {
      Task.Factory.StartNew(() =>
      {
        // The flag makes both comment getters return null until ReloadComments finishes after the
        // new comment is added.
        CommentsLoading = true;
        _issue.AddComment(comment);
        ReloadComments();
      });
    }

    public void AddAttachment(string name, string caption, byte[] attach, string binding)
    {
      Task.Factory.StartNew(() =>
      {
        var newAttachmentAdded = false;
        try
        {
          AttachmentsAdding = true;
          AttachmentsLoading = true;
          // The new attachment's view model is added only when this call reports success.
          newAttachmentAdded = _issue.AddAttachment(name, caption, attach, binding);
        }
        catch (Exception ex)
        {
          // The error is shown through the application's dispatcher because this code runs on a
          // background task and the message box must run on the UI thread.
          _issuesListVm.CurrentApp.Dispatcher.Invoke(
            () =>
            {
              MsgProvider.LogMessage(LocalizedStrings.IssueViewModel_AddAttachment_Failed_to_create_attachment, LogSeverity.Error, false, ex);
              MsgProvider.MsgBox(ex.Message, LocalizedStrings.IssueViewModel_AddAttachment_Failed_to_create_attachment, MessageBoxButton.OK, MessageBoxImage.Hand);
            });
        }
        finally
        {
          // On success the cached list is dropped so the next read rebuilds it with the new item;
          // otherwise the loading flag is recomputed from the existing list.
          if (newAttachmentAdded)
            ScheduleReloadAttachments();
          else
            UpdateAttachmentsLoading();
          AttachmentsAdding = false;
        }
      });
    }

    /// <summary>
    /// Adds an attachment with no binding value.
    /// </summary>
    public void AddAttachment(string name, string caption, byte[] attach) { AddAttachment(name, caption, attach, null); }


    public void ScheduleReloadAttachments()
    {
      // Only clears the cache; the reload itself happens the next time Attachments is read after
      // the notification.
      _attachments = null;
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Attachments));
    }

    public void DeleteAttachment(Attachment attach)
    {
      Task.Factory.StartNew(() =>
      {
        try
        {
          AttachmentsLoading = true;
          // The cache is dropped only when the removal reports success, and the next read then
          // rebuilds it and resets the loading flag.
          if (_issue.RemoveAttachment(attach))
          {
            _attachments = null;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Attachments));
          }
        }
        catch (Exception ex)
        {
          // On failure the loading flag is recomputed so the view does not stay in a loading
          // state.
          UpdateAttachmentsLoading();
          MsgProvider.LogMessage(LocalizedStrings.IssueViewModel_DeleteAttachment_Failed_to_delete_the_attachment, LogSeverity.Error, true, ex);
        }
      });
    }
    #endregion

    #endregion

    public bool WorkflowTransit(Transition stTrans)
    {
      if (null == _workflowDefinition)
        return false;

      // A transition whose Note is above None needs a comment dialog; when Note is Optional the
      // comment may be left empty.
      if (stTrans.Note > TransitionNotesEnum.None)
      {
        var commDlgVM = new CommentDlgVM
          {
            AllowEmptyComment = stTrans.Note == TransitionNotesEnum.Optional,
            BtnOkText = LocalizedStrings.OK,
            BtnCancelText = LocalizedStrings.Cancel,
            WndTitle = LocalizedStrings.IssueFormVm_AddComment,
            CommentLabel = LocalizedStrings.IssueFormVm_Comment + ":",
            DescriptionLabel = LocalizedStrings.IssueFormVm_Transition + ":",
            DescriptionText = stTrans.Start + " > " + stTrans.End[0]
          };
        var commDlg = new CommentDlg { VM = commDlgVM };
        var commDlgResult = commDlg.ShowDialog();
        // Only an explicit false result cancels, and it does so before any issue data has changed;
        // a null result goes on with the transition.
        if (commDlgResult == false) return false;

        // The note is added before the state change and server update below, so it is recorded
        // even if that update later fails.
        _issue.AddWorkflowComment(commDlgVM.CommentText, stTrans);
      }

      // set Issue properties acording to
      foreach (var pa in stTrans.PropAssigns)
        _issue.Instance.properties[pa.Key] = pa.Value;

      // Only the first End entry is used as the new state, as in the dialog text above.
      _issue.SetState(stTrans.End[0]);
      bool updateOk = _issue.UpdateServerCopy();
      if (updateOk)
      {
        _issue.Reload(); // to avoid optimistic concurrency issues because of state change
        // Comments are reloaded only when this transition added a note.
        if (stTrans.Note > TransitionNotesEnum.None)
          ReloadComments();
      }

      return updateOk;
    }

    public bool SaveChanges()
    {
      try
      {
        if (IsNew)
        {
          // The server returns its own copy of the new issue, which replaces the local object so
          // that server-assigned fields like ID and the dates become visible.
          var serverIssue = IssuesListViewModel.Project.CreateIssue(_issue);
          // If creation fails the issue stays new, and the flags are left unchanged so the user
          // can try saving again.
          if (null == serverIssue)
            return false;
          _issue = serverIssue;
        }
        else
        {
          if (!_issue.UpdateServerCopy())
            return false;
        }

        // The flags are reset only after the server call has succeeded.
        IsNew = false;
        IsModified = false;
        HaveEditingChanges = false;

        // Every displayed property is notified because _issue may now be a different object with
        // server-assigned values.
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Priority));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DateModified));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => DateCreated));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CreatedBy));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Model));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Deleted));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Closed));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Subject));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SubjectUI));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ID));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AssignedTo));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Attachments));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AllComments));
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Comments));

        return true;
      }
      catch (Exception ex)
      {
        // Any exception during the save is logged and shown, and false is returned in the same way
        // as for a failed server call.
        IssuesProvider.IrsClient.MsgProvider.LogMessage("", IssuesProvider.LogSeverity.Error, false, ex);
        IssuesProvider.IrsClient.MsgProvider.MsgBox(LocalizedStrings.FailedToEditIssue,  LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
        return false;
      }
    }
  }
}
