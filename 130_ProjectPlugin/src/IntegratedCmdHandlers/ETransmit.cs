/*
 * Intercepts the host's WinForms transmittal dialog so that its output is published into the
 * project's repository folder or project share instead of only being written to disk.
 * ETransmitHook.ProcessWindow must run first: it finds the dialog's named child controls, replaces
 * their Click handlers while keeping the originals, pre-fills and locks paths, and overlays
 * read-only boxes that show repository monikers. Save_Click then runs the original export into a
 * temporary folder and reads the real output folder from a private form field. It publishes every
 * supporting file, then the active model with its references rebuilt and its attributes updated.
 * Any abort clears the form's private m_succeeded flag. AddFileHook intercepts the add-file
 * sub-dialog the same way and pre-selects a document picked from the repository.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using SolriLia;
using DmsApi;
using DmsApi.Interfaces;
using Autodesk.Revit.DB;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using ProjectPlugin.Cloud;

namespace ProjectPlugin.IntegratedCmdHandlers
{
	/// <summary>
	/// Registered command handler: WillStart returns null and, like Ended, only opens and closes a
	/// logging scope. Dispose releases and clears _hook when one is held.
	/// </summary>
	internal class ETransmitHandler : CommandHandler
	{
		public const string Id = "CustomCtrl_%CustomCtrl_%Add-Ins%eTransmit%eTransmit";

		public override bool? WillStart(object parameter)
		{
			using (new ScopesLogger())
			{
			}

			return null;
		}

		public override void Ended(object parameter)
		{
			using (new ScopesLogger())
			{
			}
		}

		private WinHooks _hook;

		public override void Dispose()
		{
			if (null != _hook)
			{
				_hook.Dispose();
				_hook = null;
			}
		}
	}

	public class ETransmitHook : IHook, IUnhookHandler
	{
		private const string AddFileButton = "addFileButton";
		private const string CancelButton = "cancelButton";
		private const string InspectModelButton = "inspectModelButton";
		private const string FileSaveTextBox = "fileSaveTextBox";
		private const string FileOpenTextBox = "fileOpenTextBox";
		private const string FileSaveButton = "fileSaveButton";
		private const string FileOpenButton = "fileOpenButton";
		private const string MultipleOutputFoldersChkBox = "MultipleOutputFoldersCheckbox";
		private const string FolderBrowseButton = "folderOpenButton";

		/// <summary>
		/// ProcessWindow attaches only when the number of controls found equals this list's count,
		/// so a window missing any of these nine names is ignored.
		/// </summary>
		private readonly List<string> _requriedControls = new List<string>
		{
			AddFileButton,                  //0
			CancelButton,                   //1
			InspectModelButton,             //2
			FileSaveTextBox,                //3
			FileOpenTextBox,                //4 
			FileSaveButton,                 //5
			FileOpenButton,                 //6
			MultipleOutputFoldersChkBox,    //7 
			FolderBrowseButton              //8
		};

		/// <summary>
		/// When null, Save_Click falls back to the dialog's own save behaviour and ProcessWindow
		/// leaves the save path editable.
		/// </summary>
		private readonly ProjectFolder _projectFolder;
		/// <summary>
		/// When set, ProcessWindow fixes the model path and disables every control that could
		/// change it.
		/// </summary>
		private readonly ProjectItem _projectItem;
		private readonly IDocumentAccessor _documentAccessor;
		/// <summary>
		/// Keeps a second matching window from re-attaching; Form_FormClosing resets it so a later
		/// dialog can attach again.
		/// </summary>
		private bool _attached;
		/// <summary>
		/// Created for each redirected save and disposed in OnUnhook, so the exported files stay on
		/// disk while they are being published.
		/// </summary>
		private TemporaryFolderCreator _tempFolderKeeper;

		/// <summary>
		/// With only a folder, the output path is fixed but the user still picks the model.
		/// </summary>
		public ETransmitHook(ProjectFolder pf)
		{
			_projectFolder = pf;
		}

		public ETransmitHook(ProjectFolder pf, ProjectItem item, IDocumentAccessor documentAccessor)
		{
			_projectFolder = pf;
			_projectItem = item;
			_documentAccessor = documentAccessor;
		}

		/// <summary>
		/// Previous Click handlers returned by OverloadEvent; each replacement handler calls its
		/// original so the dialog's native behaviour still runs.
		/// </summary>
		private EventHandler _addFileOriginal;
		private EventHandler _cancelOriginal;
		private EventHandler _saveOriginal;
		private EventHandler _browseModelOriginal;
		private Dictionary<string, Control> _children;
		private Form _form;
		/// <summary>
		/// Overlay boxes are created lazily and forgotten on closing, so each new attachment builds
		/// fresh ones.
		/// </summary>
		private TextBox _overloadedfileSaveTextBox;
		private TextBox _overloadedfileOpenTextBox;

		/// <summary>
		/// ProcessWindow calls UnHook on this, so the owner must assign it before any window is
		/// processed.
		/// </summary>
		public WinHooks WinHook { get; set; }

		public void ProcessWindow(IntPtr handle)
		{
			if (_attached)
				return;

			_form = Control.FromHandle(handle) as Form;
			if (null == _form)
				return;

			_children = new Dictionary<string, Control>();
			_form.CollectChildren(_requriedControls, ref _children);

			// A partial match is probably a different window; returning while _attached is still
			// false lets the next window be examined.
			if (_children.Count != _requriedControls.Count)
				return;

			_attached = true;
			WinHook.UnHook(); // unhook after get forms it can be attached again when user try to ePublish/Package

			// Handlers are swapped before any text is set, so the originals are captured before
			// the dialog reacts to later changes.
			_addFileOriginal = _children[AddFileButton].OverloadEvent("Click", new EventHandler(AddFileClick));
			_cancelOriginal = _children[CancelButton].OverloadEvent("Click", new EventHandler(Cancel_Click));
			_saveOriginal = _children[InspectModelButton].OverloadEvent("Click", new EventHandler(Save_Click));
			_browseModelOriginal = _children[FileOpenButton].OverloadEvent("Click", new EventHandler(BrowseModel_Click));
			_form.FormClosing += Form_FormClosing;
			_form.FormClosed += Form_FormClosed;

			// Forces the output to the project folder's local path and disables its browse button
			// so the user cannot redirect it.
			if (null != _projectFolder)
			{
				_children[FileSaveTextBox].Text = _projectFolder.GetLocalPath(true);
				_children[FileSaveButton].Enabled = false;
			}

			// The accessor's local path wins; otherwise a server item shows its repository id and
			// any other item shows its local path.
			if (null != _projectItem)
			{
				if (null != _documentAccessor)
				{
					_children[FileOpenTextBox].Text = _documentAccessor.LocalPath;
				}
				else
				{
					_children[FileOpenTextBox].Text = _projectItem.IsRevitServerItem()
						? _projectItem.Document.RepositoryId
						: _projectItem.GetLocalPath(true);
				}

				((TextBox)_children[FileOpenTextBox]).ReadOnly = true;
				_children[FileOpenButton].Enabled = false;
				if (null != _children[MultipleOutputFoldersChkBox])
				{
					var chkBox = (CheckBox)_children[MultipleOutputFoldersChkBox];
					chkBox.Checked = false;
					chkBox.Enabled = false;
				}

				if(null != _children[FolderBrowseButton])
				{
					_children[FolderBrowseButton].Enabled = false;
				}
			}

			// If the save path resolves to a folder that IsNullOrNotDms does not reject, its
			// moniker is overlaid; otherwise the mapped project share path is shown, if there is
			// one.
			var folder =
				_children[FileSaveTextBox].Text.GetFolderWithConnectionSwitch();
			if (!Folder.IsNullOrNotDms(folder))
				UpdateOverloadedSaveTextBox(folder.Moniker);
			else
			{
				if (null != _projectFolder && _projectFolder.IsProjectShareMapped)
					UpdateOverloadedSaveTextBox(_projectFolder.MappedRepositoryFolder.RepositoryPath.GetProjectSharePath());
			}

			if (null != _documentAccessor)
			{
				UpdateOverloadedOpenTextBox(_documentAccessor.DocumentMoniker);
			}
			else
			{
				// The open overlay appears only when the path maps to a non-empty odmaid; a plain
				// local file gets no overlay.
				var odmaid = _children[FileOpenTextBox].Text.GetOdmaidWithConnectionSwitch();
				if (!string.IsNullOrEmpty(odmaid))
					UpdateOverloadedOpenTextBox(Dms.Provider.DocumentInfo.GetMoniker(odmaid));
			}
		}

		/// <summary>
		/// The accessor passed to the constructor is disposed here, so the hook owns it once it is
		/// given.
		/// </summary>
		private void Form_FormClosed(object sender, FormClosedEventArgs e)
		{
			if (_documentAccessor != null)
				_documentAccessor.Dispose();
		}

		/// <summary>
		/// Runs before the form closes and prepares the hook for the next dialog instance.
		/// </summary>
		private void Form_FormClosing(object sender, FormClosingEventArgs e)
		{
			_attached = false;
			_overloadedfileSaveTextBox = null;
			_overloadedfileOpenTextBox = null;
		}

		/// <summary>
		/// The original browse runs first so the text box already holds the new file; a path with
		/// no odmaid hides the overlay.
		/// </summary>
		private void BrowseModel_Click(object sender, EventArgs e)
		{
			_browseModelOriginal(sender, e);
			var odmaid = _children[FileOpenTextBox].Text.GetOdmaidWithConnectionSwitch();
			if (!string.IsNullOrEmpty(odmaid))
				UpdateOverloadedOpenTextBox(Dms.Provider.DocumentInfo.GetMoniker(odmaid));
			else
				UpdateOverloadedOpenTextBox(null);
		}

		/// <summary>
		/// An empty moniker hides the overlay. The first non-empty moniker creates a box that
		/// copies the original's geometry, anchor and colours and sits in front of it in the same
		/// parent. Later calls change only its text.
		/// </summary>
		private void UpdateOverloadedOpenTextBox(string moniker)
		{
			if (string.IsNullOrEmpty(moniker))
			{
				if (null != _overloadedfileOpenTextBox)
					_overloadedfileOpenTextBox.Hide();
			}
			else
			{
				if (null == _overloadedfileOpenTextBox)
				{
					var s = ((TextBox)_children[FileOpenTextBox]);
					_overloadedfileOpenTextBox = new TextBox
					{
						Location = s.Location,
						Width = s.Width,
						Height = s.Height,
						Anchor = s.Anchor,
						Dock = s.Dock,
						ForeColor = s.ForeColor,
						BackColor = s.BackColor,
						Name = s.Name + "pw",
						TextAlign = s.TextAlign,
						ReadOnly = true
					};

					// Layout is suspended so adding and raising the overlay is laid out in one
					// pass.
					_children[FileOpenTextBox].Parent.SuspendLayout();
					_children[FileOpenTextBox].Parent.Controls.Add(_overloadedfileOpenTextBox);
					_overloadedfileOpenTextBox.BringToFront();
					_overloadedfileOpenTextBox.Show();
					_children[FileOpenTextBox].Parent.ResumeLayout();
				}

				_overloadedfileOpenTextBox.Text = moniker;
			}
		}

		/// <summary>
		/// Same overlay logic as UpdateOverloadedOpenTextBox, applied to the save-folder box.
		/// </summary>
		private void UpdateOverloadedSaveTextBox(string moniker)
		{
			if (string.IsNullOrEmpty(moniker))
			{
				if (null != _overloadedfileSaveTextBox)
					_overloadedfileSaveTextBox.Hide();
			}
			else
			{
				if (null == _overloadedfileSaveTextBox)
				{
					var s = ((TextBox)_children[FileSaveTextBox]);
					_overloadedfileSaveTextBox = new TextBox
					{
						Location = s.Location,
						Width = s.Width,
						Height = s.Height,
						Anchor = s.Anchor,
						Dock = s.Dock,
						ForeColor = s.ForeColor,
						BackColor = s.BackColor,
						Name = s.Name + "pw",
						TextAlign = s.TextAlign,
						ReadOnly = true
					};

					_children[FileSaveTextBox].Parent.SuspendLayout();
					_children[FileSaveTextBox].Parent.Controls.Add(_overloadedfileSaveTextBox);
					_overloadedfileSaveTextBox.BringToFront();
					_overloadedfileSaveTextBox.Show();
					_children[FileSaveTextBox].Parent.ResumeLayout();
				}

				_overloadedfileSaveTextBox.Text = moniker;
			}
		}

		private void Save_Click(object sender, EventArgs e)
		{
			using (new ScopesLogger())
			{
				// Without a project folder there is nowhere to publish, so the dialog behaves
				// natively.
				if (null == _projectFolder)
				{
					_saveOriginal(sender, e);
					return;
				}

				var folderPath = _children[FileSaveTextBox].Text;
				var idmsFolder =
					folderPath.GetFolderWithConnectionSwitch();

				// Neither a repository folder nor a mapped share means a plain export to the
				// chosen path; afterwards the folder is flagged as updated through
				// ProjectFolderUpdated.
				if (Folder.IsNullOrNotDms(idmsFolder)
					&& !_projectFolder.IsProjectShareMapped)
				{
					// standard export
					_saveOriginal(sender, e);
					using (var unlockFolder = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _projectFolder))
					{
						unlockFolder.viewModelGetter = () => Application.Instance.ProjectViewModel;
						unlockFolder.NeedUpdate = true;
					}
					return;
				}

				// The export is redirected to a fresh temporary folder by swapping the text box.
				// If the folder could not be created, TemporaryPublishFolder is null and the
				// user's path is kept.
				_tempFolderKeeper = new TemporaryFolderCreator();
				if (!string.IsNullOrEmpty(_tempFolderKeeper.TemporaryPublishFolder))
					_children[FileSaveTextBox].Text = _tempFolderKeeper.TemporaryPublishFolder;

				using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
				{
					_saveOriginal(sender, e);
				}

				//restore text
				_children[FileSaveTextBox].Text = folderPath;

				// The dialog appends a timestamp to the output folder, so the real directory is
				// read from its private field by reflection; a missing field or directory stops
				// here with an error.
				var field = _form.GetType().GetField("m_outputDirectoryWithTimestamp",
					System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);

				if (null == field)
				{
					Ump.Provider.WriteError(LocalizedStrings.ETransmitHook_Save_Click_Cannot_obtain_destination_eTransmit_folder, true);
					return;
				}

				var saveDir = field.GetValue(_form) as string;
				if (string.IsNullOrEmpty(saveDir) || !Directory.Exists(saveDir))
				{
					Ump.Provider.WriteError(LocalizedStrings.ETransmitHook_Save_Click_Cannot_obtain_destination_eTransmit_folder, true);
					return;
				}

				// dic maps the uid of each published supporting file to its local path; uidic maps
				// that uid to the unique name PublishFile returned, which is used later to rewrite
				// references.
				var dic = new Dictionary<string, string>();
				var uidic = new Dictionary<string, string>();
				// The active model is matched by file name, for example a path ending in Tower.rvt
				// matches the exported Tower.rvt. That file is held back and published last.
				var activeDocPath = Path.GetFileName(_children[FileOpenTextBox].Text);
				string activeItemPublishedPath = null;
				string activeItemSavePath = null;

				var fop = new FileOperationDialogParams(FileOperation.Publish, true, true);
				// With zero or one exported file the publish dialogs run in single-file mode.
				if (Directory.GetFiles(saveDir).Length <= 1)
					fop.multipleFiles = false;

				foreach (var filePath in Directory.GetFiles(saveDir))
				{
					if (Path.GetFileName(filePath) == activeDocPath)
					{
						activeItemPublishedPath = filePath;
						continue;
					}

					// Each supporting file goes to the share when it is mapped, and also to the
					// repository folder when IsPwMapped is set.
					if (_projectFolder.IsProjectShareMapped)
					{
						PwdiProjectPresentation.DmsExtenstions.PublishFileToShare(_projectFolder,
							filePath, ref fop);
						// Canceled skips just this file; None aborts the whole save and marks the
						// dialog unsuccessful, and reflection errors are swallowed.
						if (fop.lastFileOperation == FileOperation.Canceled) continue;

						if (fop.lastFileOperation == FileOperation.None)
						{
							try
							{
								_form.GetType().GetField("m_succeeded",
									System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
									.SetValue(_form, false);
							}
							catch
							{
							}

							return;
						}
					}

					if (_projectFolder.IsPwMapped)
					{
						var uid = _projectFolder.PublishFile(filePath, out var uniqueName, ref fop);
						if (fop.lastFileOperation == FileOperation.Canceled) continue;
						if (fop.lastFileOperation == FileOperation.None)
						{
							try
							{
								_form.GetType().GetField("m_succeeded", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(_form, false);
							}
							catch
							{
							}
							return;
						}

						// A publish that returns no uid is reported, and the file is left out of
						// the references added later.
						if (string.IsNullOrEmpty(uid))
						{
							Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish__, filePath), true);
						}
						else
						{
							dic.Add(uid, filePath);
							if (!string.IsNullOrEmpty(uniqueName))
								uidic.Add(uid, uniqueName);
						}
					}
				}

				// With a naming rule, the exported model is opened detached and read-only in
				// effect, closed without saving, and its project attributes decide the final name.
				// Any failure is logged and the previous path is kept.
				if (null != _projectFolder && !string.IsNullOrEmpty(_projectFolder.NamingRule))
				{
					try
					{
						using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
						{
							var namingDoc = Application.Instance.UIApp.Application.OpenDocumentFile(
								ModelPathUtils.ConvertUserVisiblePathToModelPath(activeItemPublishedPath),
								new OpenOptions
								{
									DetachFromCentralOption = DetachFromCentralOption.DetachAndDiscardWorksets
								});

							var attributes = RevitUtils.GetAttributes(namingDoc.ProjectInformation.Parameters,false, true);
							namingDoc.Close(false);
							activeItemPublishedPath = _projectFolder.GetNameByRule(activeItemPublishedPath, attributes, true);
						}
					}
					catch (Exception ex)
					{
						Dms.Provider.WriteError(ex.Message);
					}
				}

				// No active model among the exported files, or an empty renamed path, fails the
				// whole transmittal.
				if (string.IsNullOrEmpty(activeItemPublishedPath))
				{
					try
					{
						_form.GetType().GetField("m_succeeded", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(_form, false);
					}
					catch
					{
					}

					Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Publishing_of_e_transmittal_is_failed,
						LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
					return;
				}

				var objUid = "";

				// If a document with the active file's name already exists in the target folder
				// and can be locked, its references to supporting files are first rewritten from
				// uid to the unique name, saved locally and unlocked. The active file is then
				// published and the existing document's direct references are removed.
				if (_projectFolder.IsPwMapped)
				{
					var uid = idmsFolder.FindDocument(Path.GetFileName(activeItemPublishedPath));
					if (!string.IsNullOrEmpty(uid) && Dms.Provider.Document.Lock(uid))
					{
						var refs = Dms.Provider.References.GetDirectReferences(uid);
						foreach (var reference in refs)
						{
							if (!uidic.TryGetValue(reference.Odmaid, out var uniqueName)) continue;
							reference.Odmaid = uniqueName;
							if (!Dms.Provider.References.Update(uid, reference)) continue;
						}

						Dms.Provider.Document.SaveLocally(uid);
						Dms.Provider.Document.UnLock(uid);

						objUid = _projectFolder.PublishFile(activeItemPublishedPath,
							out _, ref fop, false, activeItemSavePath);

						foreach (var reference in Dms.Provider.References.GetDirectReferences(uid))
						{
							Dms.Provider.References.Remove(uid, reference);
						}
					}
					else
						objUid = _projectFolder.PublishFile(activeItemPublishedPath, out _, ref fop, false, activeItemSavePath);

					// For the active model both Canceled and None abort, unlike supporting files,
					// where Canceled only skips.
					if (fop.lastFileOperation == FileOperation.Canceled || fop.lastFileOperation == FileOperation.None)
					{
						try
						{
							_form.GetType().GetField("m_succeeded", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(_form, false);
						}
						catch
						{
						}
						return;
					}
				}

				if (!string.IsNullOrEmpty(objUid))
				{
					// Each supporting file becomes a reference of the published model, with
					// ElementID numbered from 1 in dictionary order (three files get 1, 2 and 3),
					// and each is unlocked after it is linked.
					ulong i = 1;
					foreach (var pair in dic)
					{
						Dms.Provider.References.Add(objUid, new ReferenceInformation()
						{
							ElementID = i++,
							Odmaid = pair.Key,
							Type = ReferenceTypes.Reference
						});

						Dms.Provider.Document.UnLock(pair.Key);
					}
				}

				// Attributes are written into the repository copy when the active model was
				// published there, otherwise into the exported local file.
				var updatedDocumentPath = !string.IsNullOrEmpty(objUid)
					? Dms.Provider.PathFromOdmaId(objUid)
					: activeItemPublishedPath;

				// update assosiationinformation
				Autodesk.Revit.DB.Document doc = null;
				using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
				{
					try
					{
						// The document is opened detached and with worksets discarded; a failure
						// is only a warning and skips all attribute updates.
						doc = Application.Instance.UIApp.Application.OpenDocumentFile(
							ModelPathUtils.ConvertUserVisiblePathToModelPath(updatedDocumentPath),
							new OpenOptions {DetachFromCentralOption = DetachFromCentralOption.DetachAndDiscardWorksets});
					}
					catch
					{
						Ump.Provider.WriteWarning(LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document, true);
					}

					if (null != doc)
					{
						var doUpdateP = false;
						// Drawing attributes are updated only for an item in the current project's
						// ProjecSharePdidocuments folder, and only when that project enables
						// UpdateDrawingAttributesOnPublish.
						if (null != _projectItem
							&& _projectItem.ParentFolder.FolderRole == FolderRole.ProjecSharePdidocuments
							&& _projectItem.ParentFolder.Project.Id == Application.Instance.ProjectDocument.Project.Id)
						{
							var pd = Application.Instance.ProjectDocument;
							if (_projectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish)
							{
								doUpdateP = doc.UpdateAttributes(_projectItem, pd, true);
							}
						}

						// update dms doc metadata
						if (!string.IsNullOrEmpty(objUid))
						{
							doc.ProjectInformation.Parameters.AttributesToDmsDocument(objUid, _projectFolder);
						}

						var saveAsPath = "";
						if (doUpdateP)
						{
							try
							{
								// A read-only or unnamed document is saved to a temporary .rvt,
								// which is copied over the target after Close. A failed save
								// clears saveAsPath so that no copy is attempted.
								if (doc.IsReadOnlyFile || string.IsNullOrEmpty(doc.PathName))
								{
									saveAsPath = System.IO.Path.GetTempFileName() + ".rvt";
									var sdoc = ModelPathUtils.ConvertUserVisiblePathToModelPath(saveAsPath);
									doc.SaveAs(sdoc, new SaveAsOptions { OverwriteExistingFile = true });
								}
								else doc.Save();
							}
							catch
							{
								saveAsPath = "";
								Ump.Provider.WriteWarning(
							LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document_properties__manual_update_could_be_requried,
							true);
							}
						}
						// Any changes are already saved, so the document is closed without saving
						// again, which also releases the file before the copy.
						doc.Close(false);

						if (!string.IsNullOrEmpty(saveAsPath))
						{
							try
							{
								File.Copy(saveAsPath, updatedDocumentPath, true);
								File.Delete(saveAsPath);
							}
							catch
							{
								Ump.Provider.WriteWarning(LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document,
										true);
							}
						}
					}
				}

				// publish to project share
				var publishFailed = string.IsNullOrEmpty(objUid);

				if (!string.IsNullOrEmpty(objUid))
					Dms.Provider.Document.UnLock(objUid);

				if (_projectFolder.IsProjectShareMapped)
				{
					publishFailed = null ==
										PwdiProjectPresentation.DmsExtenstions.PublishFileToShare(_projectFolder,
											activeItemPublishedPath, ref fop);
					if (fop.lastFileOperation == FileOperation.Canceled || fop.lastFileOperation == FileOperation.None)
					{
						try
						{
							_form.GetType().GetField("m_succeeded",
								System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
								.SetValue(_form, false);
						}
						catch
						{
						}

						return;
					}
				}

				// Reaching this point with a failure marks the dialog unsuccessful and tells the
				// user.
				if (publishFailed)
				{
					try
					{
						_form.GetType().GetField("m_succeeded", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(_form, false);
					}
					catch
					{
					}

					Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Publishing_of_e_transmittal_is_failed,
						LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
					return;
				}

				// After a successful publish the project folder is flagged as updated through
				// ProjectFolderUpdated.
				if (null != _projectFolder)
				{
					using (var unlockFolder = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _projectFolder))
					{
						unlockFolder.viewModelGetter = () => Application.Instance.ProjectViewModel;
						unlockFolder.NeedUpdate = true;
					}
				}
			}
		}

		/// <summary>
		/// Forwards to the dialog's own cancel handler when one was captured.
		/// </summary>
		private void Cancel_Click(object sender, EventArgs e)
		{
			if (null != _cancelOriginal)
				_cancelOriginal(sender, e);
		}

		/// <summary>
		/// A second hook is active only while the original handler runs, so a window opened during
		/// that call is intercepted by AddFileHook; disposing it removes the hook afterwards.
		/// </summary>
		private void AddFileClick(object sender, EventArgs e)
		{
			using (new WinHooks(new AddFileHook()))
			{
				_addFileOriginal(sender, e);
			}
		}

		/// <summary>
		/// Deletes the temporary export folder once the hook is removed, not at the end of
		/// Save_Click.
		/// </summary>
		public void OnUnhook()
		{
			if (null != _tempFolderKeeper)
			{
				_tempFolderKeeper.Dispose();
				_tempFolderKeeper = null;
			}
		}

		/// <summary>
		/// Each instance names a folder with a new GUID in "N" format, 32 hex digits with no
		/// dashes, under the user temp path. If creation throws, the name becomes null, and Dispose
		/// then does nothing. Otherwise Dispose deletes the folder recursively and only warns if
		/// that fails.
		/// </summary>
		class TemporaryFolderCreator : IDisposable
		{
			private readonly string _temporaryPublishFolder;

			public TemporaryFolderCreator()
			{
				_temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
				try
				{
					if (!Directory.Exists(_temporaryPublishFolder))
						Directory.CreateDirectory(_temporaryPublishFolder);
				}
				catch
				{
					_temporaryPublishFolder = null;
				}
			}

			public string TemporaryPublishFolder => _temporaryPublishFolder;

			public void Dispose()
			{
				if (null == _temporaryPublishFolder)
					return;
				try
				{
					Directory.Delete(_temporaryPublishFolder, true);
				}
				catch
				{
					Dms.Provider.WriteWarning("Cannot remove:" + _temporaryPublishFolder);
				}
			}
		}
	}

	/// <summary>
	/// This class used to dynamical change opened dialog through interceptor
	/// </summary>
	public class AddFileHook : IHook
	{
		private const string AddFile = "addFile";
		private const string FileList = "fileList";
		private const string RemoveFile = "removeFile";

		/// <summary>
		/// Only a window holding all three of these named controls is treated as the add-file
		/// dialog.
		/// </summary>
		private readonly List<string> _requriedControls = new List<string>
		{
			AddFile,
			FileList,
			RemoveFile
		};

		public WinHooks WinHook { get; set; }
		private EventHandler _addFileOriginal;
		private EventHandler _removeFileOriginal;

		/// <summary>
		/// It has no attached flag: it unhooks on the first full match, so later windows are not
		/// processed.
		/// </summary>
		public void ProcessWindow(IntPtr hwnd)
		{
			var form = Control.FromHandle(hwnd) as Form;
			if (null == form)
				return;

			var children = new Dictionary<string, Control>();
			form.CollectChildren(_requriedControls, ref children);

			if (children.Count == _requriedControls.Count)
			{
				WinHook.UnHook(); // unhook after get forms it can be attached again when user try to ePublish/Package

				_addFileOriginal = children[AddFile].OverloadEvent("Click", AddFileClick);
				_removeFileOriginal = children[RemoveFile].OverloadEvent("Click", removeFile_Click);
			}
		}

		/// <summary>
		/// The repository picker runs first. Cancel stops without the native dialog. OK with a
		/// refreshed local copy runs the native add under a FileNameHook that pre-selects that
		/// copy. Any other result, or a failed copy update, falls through to the native dialog
		/// unaided.
		/// </summary>
		private void AddFileClick(object sender, EventArgs e)
		{
			var editFilesMode = true;
			string selectedDocument = null;
			var initialId = "";
			var clickResult =
				Dms.Provider.UI.SelectDocument(LocalizedStrings.AddFileHook_AddFileClick_Select_document_to_eTransmit, null,
					initialId, true, false, ref editFilesMode, ref selectedDocument);

			if (clickResult == DmsDialogResult.Cancel)
				return;

			if (clickResult == DmsDialogResult.OK)
			{
				string localPath;
				if (Dms.Provider.Document.UpdateLocalCopy(selectedDocument,UpdateDocumentFlags.DisplayDialog, out localPath))
				{
					var hook = new FileNameHook(1148, false, true)
					{
						FileNameToSelect = localPath
					};
					using (new WinHooks(hook))
					{
						_addFileOriginal(sender, e);
					}
					return;
				}
			}

			_addFileOriginal(sender, e);
		}

		/// <summary>
		/// Passes straight through to the dialog's own remove handler.
		/// </summary>
		private void removeFile_Click(object sender, EventArgs e)
		{
			_removeFileOriginal(sender, e);
		}
	}
}
