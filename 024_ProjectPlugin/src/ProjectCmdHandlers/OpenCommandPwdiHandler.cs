/*
 * Opens a project item in the way its repository type requires. WillStart reloads the project,
 * re-finds the item and maps its attachments. It then branches on repository type:
 * project-exchange documents go through the document management provider and document storage,
 * standard and DGN files are opened from disk, file-based ones as models, and cloud documents
 * through CloudDocCommands. Revit files found on disk go through OpenRevitFile, which decides
 * between opening a central model directly and opening a local copy through Revit's own Open
 * command. Every WillStart path returns false, and each failure is reported to the user through a
 * message box.
 */
using System;
using System.Linq;
using System.IO;
using System.Diagnostics;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;
using System.Windows;
using ProjectPlugin.Cloud;

namespace ProjectPlugin.ProjectCmdHandlers
{
   public class OpenCommandPwdiHandler : PwdiProjectCmdHandlerBase<ProjectItem>
   {
      /// <summary>
      /// The default read-only mode. WillStart copies it into a local variable, so a per-call
      /// downgrade to read-only never changes later calls.
      /// </summary>
      private readonly bool _readOnly;
      /// <summary>
      /// When set, central models are always opened through the local-copy route without asking,
      /// and non-central models are refused.
      /// </summary>
      private readonly bool _createLocalCopy;
      /// <summary>
      /// Used only in the project-exchange branch: when set, the stored work file is opened by
      /// posting Revit's Open command instead of calling OpenAndActivateDocument.
      /// </summary>
      private readonly bool _eventContext;

      public OpenCommandPwdiHandler(bool readOnly = false, bool createLocalCopy = false, bool eventContext = false) : base(readOnly ? CommandId.OpenReadOnly : CommandId.Open)
      {
         _readOnly = readOnly;
         _createLocalCopy = createLocalCopy;
         _eventContext = eventContext;
         // Overrides the id the base constructor chose, so a local-copy handler reports
         // CreateLocalCopy whatever readOnly is.
         if (createLocalCopy)
            Id = CommandId.CreateLocalCopy;
      }

      /// <summary>
      /// Decides how to open a Revit file found on disk and returns false only when the user
      /// cancels, the file is refused, or its header can't be read. Any later open failure is shown
      /// as a message box, and the method still returns true.
      /// </summary>
      private bool OpenRevitFile(string localPath, bool readOnly)
      {
         bool openLocal = false;
         bool eTransmitMode = false;
         try
         {
            // Reading the file header throws for files this Revit can't read. The catch below
            // reports that as a file created in a later version.
            var info = BasicFileInfo.Extract(localPath);
            if (info.IsCentral)
            {
               // An eTransmitted central model is opened directly without asking, so the
               // YesNoCancel prompt below only applies to ordinary central models.
               eTransmitMode = TransmissionData.IsDocumentTransmitted(ModelPathUtils.ConvertUserVisiblePathToModelPath(localPath));
               var result = MessageBoxResult.No;
               if (eTransmitMode)
               {
                  Ump.Provider.WriteInfo("Opening eTransmitted model", false);
               }
               else
               {
                  // result starts as No so that the _createLocalCopy short-circuit, which shows no
                  // box, can't be mistaken for Cancel. Traced: createLocalCopy gives openLocal
                  // true; otherwise Yes gives the local route, No opens the central file directly,
                  // and Cancel stops.
                  if (_createLocalCopy || (result = Ump.Provider.MsgBox(LocalizedStrings.You_are_opening_cf, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)) == MessageBoxResult.Yes)
                  {
                     openLocal = true;
                  }
                  // Without this the Cancel answer would fall through and open the central model
                  // directly, because openLocal is still false.
                  if (result == MessageBoxResult.Cancel)
                     return false;   
               }
            }
            else
            {
               if (_createLocalCopy)
               {
                  Ump.Provider.MsgBox(LocalizedStrings.Document_is_not_cf, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  return false;
               }
            }
         }
         catch
         {
            Ump.Provider.MsgBox(string.Format(LocalizedStrings.CreatedInLaterVersionCannotOpen, Path.GetFileName(localPath)), LocalizedStrings.ProjectWise, MessageBoxButton.OK, MessageBoxImage.Error);
            return false;
         }

         if (openLocal)
         {
            // The hook is given the file name to select, and Revit's Open command is posted to the
            // main window. Revit's own dialog then handles creating the local copy.
            // ClassicIntegration is disabled only while the message is sent.
            FileOpenHook opHook = new FileOpenHook(true, false)
            {
               FileNameToSelect = localPath
            };
            using (new WinHooks(opHook))
            {
               using (new ClassicIntegration.Disable())
               {
                  var cmd = RevitCommandId.LookupPostableCommandId(PostableCommand.Open);
                  Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(cmd.Id), IntPtr.Zero);
               }
            }
         }
         else
         {
            try
            {
               Application.Instance.UIApp.OpenAndActivateDocument(localPath);
            }
            catch (FileAccessException ex)
            {
               // The save-failure message is chosen only when all three conditions hold: the model
               // was eTransmitted, the exception carries this exact HResult, and the file has the
               // read-only attribute. Any other FileAccessException gets the generic cannot-open
               // message.
               if (eTransmitMode && ex.HResult == -2146233088 && (File.GetAttributes(localPath) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
               {
                  Ump.Provider.MsgBox(readOnly ? LocalizedStrings.TheROModelCouldNotBeSaved : LocalizedStrings.TheModelCouldNotBeSaved, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
               }
               else
               {
                  Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);                  
               }
            }
            catch
            {
               Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
            }
         }

         return true;
      }

      /// <summary>
      /// Compares lower-cased suffixes, so "Model.RVT" and "lib.Rfa" count, while "model.rvt.bak"
      /// does not.
      /// </summary>
      private bool IsRevitDocument(string localPath)
      {
         return localPath.ToLower().EndsWith(".rvt") || localPath.ToLower().EndsWith(".rfa") || localPath.ToLower().EndsWith(".rte");
      }

      /// <summary>
      /// Forces a fresh local copy, then marks the file read-only before Revit opens it, so the
      /// model can't be saved back over the managed copy. The update status is not inspected, and
      /// the read-only attribute is left on the file afterwards.
      /// </summary>
      private void OpenPWDocAsReadOnly(string repositoryId, string localPath)
      {
         string status;
         Dms.Provider.Document.UpdateLocalCopy(repositoryId, DmsApi.UpdateDocumentFlags.Force, out status);

         File.SetAttributes(localPath, File.GetAttributes(localPath) | FileAttributes.ReadOnly);
         try
         {
            Application.Instance.UIApp.OpenAndActivateDocument(localPath);
         }
         catch
         {
            Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
         }
      }

      public override bool WillStart(ProjectItem itm)
      {
         using (new ScopesLogger())
         {
            var readOnly = _readOnly;
            // The project is reloaded and the passed item is replaced by the item with the same Id
            // from the reloaded ItemsFlat. All later checks therefore use current data, and an
            // item that has since disappeared is reported as invalid.
            Application.Instance.ProjectDocument.Reload(true, false);
            Application.Instance.ProjectViewModel.Update(itm);
            itm = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(i => i.Id == itm.Id);
            if (itm == null)
            {
               Ump.Provider.MsgBox(LocalizedStrings.InvalidItemError, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
               return false;
            }

            // The path may be empty. That is tolerated only for file-based and cloud repositories,
            // whose branches open by RepositoryId rather than by local path.
            var path = itm.GetLocalPath(true);

            if (string.IsNullOrEmpty( path ))
            {
               if (itm.Document == null || (itm.Document.Repository.RepositoryType != RepositoryType.FileBased && itm.Document.Repository.RepositoryType != RepositoryType.CloudDocument))
               {
                  Ump.Provider.MsgBox(string.Format(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, itm.Name), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  return false;
               }

            }

            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.Open);

            if (itm.Attachments != null && itm.Attachments.Any())
            {
               // Each attachment's item is mapped to a local path first, so the IFC attachments
               // recreated afterwards can refer to files that are present locally.
               foreach (var attachedIfc in itm.Attachments.Where(att => att.ProjectItem != null))
               {
                  bool fileExisted;
                  Application.Instance.ProjectDocument.GetMappedPath(attachedIfc.ProjectItem, true, out fileExisted);
               }
               ReferenceUtils.RecreateIfcAttachments(Application.Instance.ProjectDocument, itm.Attachments);               
            }

            if (itm.Document.Repository.RepositoryType == RepositoryType.ProjectExchange)
            {
               if (string.IsNullOrEmpty( path ))
               {
                  Ump.Provider.MsgBox(string.Format(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, itm.Name), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  return false;
               }

               // A .PwdiProj item is a project file, so it is loaded into the project view model
               // instead of being opened as a document.
               if (path.ToLower().EndsWith(".PwdiProj".ToLower()))
               {
                  Application.Instance.ProjectViewModel.OpenProject(itm.Document.RepositoryId);
                  return false;
               }

               // Non-Revit files leave Revit. In read-only mode the local copy is refreshed and
               // the file is opened with its shell association, but only if the refresh reports
               // success. Otherwise the provider opens it in its own application.
               if (!IsRevitDocument(path))
               {
                  if (readOnly)
                  {
                     string status;
                     if (Dms.Provider.Document.UpdateLocalCopy(itm.Document.RepositoryId, DmsApi.UpdateDocumentFlags.Default, out status))
                     {
                        try
                        {
                           Process.Start(path);
                        }
                        catch
                        {
                           Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                     }
                  }
                  else
                  {
                     Dms.Provider.Document.OpenInApplication(itm.Document.RepositoryId);
                  }
                  return false;
               }

               var opRes = OpenResult.Undefined;

               // TryOpenDocument is attempted only when the path is not already open. In that case
               // opRes stays Undefined, so the ConnectedToOtherDatasource check below applies only
               // after a real attempt.
               if (!Application.Instance.IsDocumentOpened(path, RepositoryType.ProjectExchange))
               {
                  path.GetOdmaidWithConnectionSwitch();

                  // A document that isn't writable can still be opened: if the user agrees, the
                  // rest of this call switches to read-only mode.
                  if (!readOnly && !Dms.Provider.DocumentInfo.GetIsWritable(itm.Document.RepositoryId))
                  {
                     if ( MessageBoxResult.No == Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Document_cannot_be_opened_for_modification_Would_you_like_to_open_it_as_read_only_, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNo, MessageBoxImage.Question ) )
                        return false;
                     readOnly = true;
                  }

                  opRes = ClassicIntegration.TryOpenDocument(itm.Document.RepositoryId, readOnly, true);
                  // Ok means the open has already been handled, so nothing more is done here.
                  if (opRes == OpenResult.Ok)
                     return false;
               }

               if (readOnly)
               {
                  OpenPWDocAsReadOnly(itm.Document.RepositoryId, path);
               }
               else
               {
                  // A document already held by storage is reused. Otherwise it is opened for
                  // reference below, after two refusals: the path being open in Revit, and a
                  // datasource mismatch.
                  var doc = Application.Instance.Storage.GetByPath(path);
                  if (doc == null)
                  {
                     if (Application.Instance.IsDocumentOpened(path, RepositoryType.ProjectExchange))
                     {
                        Ump.Provider.MsgBox(string.Format(LocalizedStrings.Doc0isAlreadyOpenedInRevit, Path.GetFileName(path)), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        return false;
                     }

                     if (opRes == OpenResult.ConnectedToOtherDatasource)
                     {
                        Dms.Provider.References.GetDirectReferences(itm.Document.RepositoryId);
                        // The mismatch is reported only when the document has a satellite file
                        // ending in .dat, compared case-insensitively. Without such a satellite,
                        // opening continues.
                        if (Dms.Provider.Satellites.GetAll(itm.Document.RepositoryId).Any(d => Dms.Provider.DocumentInfo.GetFileName(d).EndsWith(".dat", StringComparison.InvariantCultureIgnoreCase)))
                        {
                           Ump.Provider.MsgBox(LocalizedStrings.DocumentIsPwButPwConnectedToOtherDataSource, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                           return false;
                        }
                     }

                     doc = Application.Instance.Storage.Open(itm.Document.RepositoryId, DmsApi.OpenDocumentMode.ForReference);
                     if (doc == null)
                     {
                        // If opening for reference fails, a writable document gets the plain
                        // cannot-open message. A non-writable one instead gets an offer to open
                        // read-only.
                        if ( Dms.Provider.DocumentInfo.GetIsWritable( itm.Document.RepositoryId ) )
                        {
                           Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                        else if ( MessageBoxResult.Yes == Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Document_cannot_be_opened_for_modification_Would_you_like_to_open_it_as_read_only_, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNo, MessageBoxImage.Question ))
                        {
                           OpenPWDocAsReadOnly(itm.Document.RepositoryId, path);
                        }
                        return false;
                     }
                  }

                  try
                  {
                     // Both routes open the storage work-directory copy (WorkDirFilePath), not the
                     // original path.
                     if (_eventContext)
                     {
                        FileOpenHook opHook = new FileOpenHook(false, false)
                        {
                           FileNameToSelect = doc.WorkDirFilePath
                        };
                        using (new WinHooks(opHook))
                        {
                           using (new ClassicIntegration.Disable())
                           {
                              var cmd = RevitCommandId.LookupPostableCommandId(PostableCommand.Open);
                              Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(cmd.Id), IntPtr.Zero);
                           }
                        }
                     }
                     else
                     {
                        Application.Instance.UIApp.OpenAndActivateDocument(doc.WorkDirFilePath);
                     }

                  }
                  catch
                  {
                     Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  }
               }
            }
            else if (itm.Document.Repository.RepositoryType == RepositoryType.Standard ||
                     itm.Document.Repository.RepositoryType == RepositoryType.Dgn)
            {
               // The already-open check here uses the Dgn repository type even for Standard
               // repositories.
               if (Application.Instance.IsDocumentOpened(path, RepositoryType.Dgn))
               {
                  Ump.Provider.MsgBox(string.Format(LocalizedStrings.Doc0isAlreadyOpenedInRevit, Path.GetFileName(path)), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  return false;
               }

               if (!File.Exists(path))
               {
                  Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  return false;
               }

               if (IsRevitDocument(path))
               {
                  // For a .rfa in a DGN repository, a sibling item in the same folder is also
                  // fetched to disk. It must be project-share mapped and have the same base name,
                  // compared case-insensitively, with a .txt extension. For example, Door.rfa
                  // pulls in Door.txt before the family is opened.
                  if (path.ToLower().EndsWith(".rfa") && itm.Document.Repository.RepositoryType == RepositoryType.Dgn)
                  {
                     var itemFilename = Path.GetFileNameWithoutExtension(itm.Document.OriginalName);
                     var txtItem =
                        itm.ParentFolder.Items.FirstOrDefault(
                           otherItm =>
                              otherItm.IsProjectShareMapped && !string.IsNullOrEmpty(otherItm.Document.OriginalName) &&
                              string.Compare(Path.GetFileNameWithoutExtension(otherItm.Document.OriginalName),
                                 itemFilename, true) == 0 &&
                              Path.GetExtension(otherItm.Document.OriginalName).ToLower() == ".txt");

                     if (txtItem != null)
                     {
                        txtItem.GetLocalPath(true);
                     }
                  }
                  // The return value is not used, and the branch ends with false whether
                  // OpenRevitFile succeeded or not.
                  OpenRevitFile(path, readOnly);
                  return false;
               }

               try
               {
                  if (path != null)
                     Process.Start(path);
               }
               catch
               {
                  Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                  return false;
               }
            }
            else if (itm.Document.Repository.RepositoryType == RepositoryType.FileBased)
            {
               // File-based items are always treated as central models, so the user must confirm
               // before the model is opened from its RepositoryId.
               if (Ump.Provider.MsgBox(LocalizedStrings.YouAreOpeningCentralFile, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.No)
                  return false;
               try
               {
                  var docPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(itm.Document.RepositoryId);
                  // The RepositoryId is converted to a model path and opened with default options.
                  // Opening both a central model and its local at the same time gets its own
                  // message; any other failure is reported as a Revit Server open error.
                  Application.Instance.UIApp.OpenAndActivateDocument(docPath, new OpenOptions(), false);
               }
               catch (CannotOpenBothCentralAndLocalException)
               {
                  Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_local_model_and_the_central_model, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
               }
               catch
               {
                  Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document_from_Revit_Server, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
               }
            }
            else if (itm.Document.Repository.RepositoryType == RepositoryType.CloudDocument)
            {
               try
               {
                  var opened = false;
                  // The wait cursor and InCommandState both last only for the duration of
                  // CloudDocCommands.OpenDocument. A false result gets the cannot-open message,
                  // while an exception gets the cannot-resolve-path message.
                  using (new WaitCursor())
                  using (new InCommandState(Application.Instance.ProjectViewModel))
                  {
                     opened = CloudDocCommands.OpenDocument(itm.Document.RepositoryId);
                  }
                  if (!opened)
                  {
                     Ump.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                     return false;
                  }
               }
               catch
               {
                  Ump.Provider.MsgBox(string.Format(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, itm.Name), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
               }
            }

            return false;
         }
      }
   }
}
