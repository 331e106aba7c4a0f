/*
 * Subclasses the render dialog so that its Export button publishes the image to a project folder
 * instead of only saving it to disk. ProcessWindow recognises the dialog by its two button ids and
 * attaches NewWndProc. NewWndProc records in a shared static flag whether Render was pressed. On
 * Export it shows a publish dialog, prepares the target path and runs the native save through a
 * file-name hook. It then checks the file into the mapped stores and requests a folder tree
 * update. Returning IntPtr.Zero instead of calling the base procedure stops the native handler
 * from running.
 */
using System;
using System.Collections.Generic;
using System.IO;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.Dms;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  internal class RenderDlgHook : WndProcHook, IHook
  {
    public static bool _haveRenderedView;

    public static bool HaveRenderedView
    {
      get { return _haveRenderedView; }
      set
      {
        // Only a real change notifies the view model, so repeated closes or Render clicks don't
        // call UpdateCommandsAvailability again.
        if (_haveRenderedView != value)
        {
          _haveRenderedView = value;
          if (!ReferenceEquals(null, Application.Instance.ProjectViewModel))
            Application.Instance.ProjectViewModel.UpdateCommandsAvailability();
        }
      }
    }

    public WinHooks WinHook { get; set; }

    private const int Render_ExportBtn = 2047;
    private const int Render_RenderBtn = 2033;


    public void ProcessWindow(IntPtr hwnd)
    {
      if (!Win32.IsDialog(hwnd)) return;
      // Both controls must be present, so only a dialog holding both the Export and Render ids is
      // taken.
      if ((IntPtr.Zero == Win32.GetDlgItem(hwnd, Render_ExportBtn)) || IntPtr.Zero == Win32.GetDlgItem(hwnd, Render_RenderBtn)) return;
      HaveRenderedView = false;
      // The window hook is released before Attach subclasses the found dialog.
      WinHook.UnHook();
      Attach(hwnd);
    }

    public override IntPtr NewWndProc(IntPtr hWnd, uint uMsg, IntPtr wParam, IntPtr lParam)
    {
      // WM_CLOSE means the dialog is closing, so the rendered state is reset.
      if (0x0010 == uMsg)
      {
        HaveRenderedView = false;
      }

      
      if (0x0111 == uMsg)
      {
        // WM_COMMAND carries the control id in the low word of wParam. For wParam 0x000107FF the
        // mask gives 0x07FF, which is 2047, the Export button.
        int wmId = wParam.ToInt32() & 0xffff;
        if (Render_RenderBtn == wmId)
        {
          HaveRenderedView = true;
        }
        else if (Render_ExportBtn == wmId && null != Application.Instance.ProjectDocument)
        {
          var types = new List<PublishTypeDescr>
          {
            new PublishTypeDescr {Ext = ".jpg", Description = LocalizedStrings.RenderDlgHook_NewWndProc_JPEG_Files},
            new PublishTypeDescr
            {
              Ext = ".png",
              Description = LocalizedStrings.RenderDlgHook_NewWndProc_Portable_Network_Graphics
            },
            new PublishTypeDescr{Ext = ".bmp", Description = LocalizedStrings.RenderDlgHook_NewWndProc_Bitmap_Files},
            new PublishTypeDescr{Ext = ".tif", Description = LocalizedStrings.RenderDlgHook_NewWndProc_TIFF_Files}
          };
          var parameters = RevitUtils.GetAttributes(Application.Instance.UIApp.ActiveUIDocument.ActiveView.Parameters, false, true);
          var exportDialog =
            new PublishDialog(hWnd)
            {
              PublishVM =
                  new PublishVM(Application.Instance.ProjectDocument.Project, PwdiProject.FolderRole.PublishFolder)
                  {
                    Name = Application.Instance.UIApp.ActiveUIDocument.ActiveView.GetFilenameForView(),
                    Types = types,
                    SelectedType = types[0]
                  }
            };

          // Cancelling the publish dialog swallows the click, so the native export never runs.
          if (false == exportDialog.ShowDialog())
            return IntPtr.Zero;

          if (exportDialog.PublishVM.FromDiskSelected)
          {
            // Choosing disk falls back to the plain native export, with classic integration
            // disabled around that call.
            using (new ClassicIntegration.Disable()) return base.NewWndProc(hWnd, uMsg, wParam, lParam);
          }

          var folder = exportDialog.PublishVM.Location;

          var folderPath = folder.GetLocalPath();
          try
          {
            // If the folder cannot be created, a message is shown and the click is swallowed.
            if (!Directory.Exists(folderPath))
              Directory.CreateDirectory(folderPath);
          }
          catch (Exception)
          {
            Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_resolve_destination_path, LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error);
            {
              return IntPtr.Zero;
            }
          }

          var fileName = exportDialog.PublishVM.DestinationFileName;
          // The final name comes from the folder's naming rule, applied to the active view's
          // parameters gathered above.
          fileName = folder.GetNameByRule(fileName, parameters);

          try
          {
            // Any existing file at the target is deleted first. If that fails, the export stops
            // with a message.
            if (File.Exists(fileName))
              File.Delete(fileName);
          }
          catch (Exception)
          {
            Ump.Provider.MsgBox(LocalizedStrings.RenderDlgHook_NewWndProc_Cannot_access_file_ + Path.GetFileName(fileName),
              LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error);
            {
              return IntPtr.Zero;
            }
          }

          // The hook is given the computed path to select in the save dialog that the native
          // procedure opens.
          var hook = new FileNameHook(0x32ce, true) { FileNameToSelect = fileName };

          IntPtr res;
          // The using scope limits the file-name hook to the single base call.
          using (new WinHooks(hook))
          {
            using (new ClassicIntegration.Disable())
            {
              //this call would try to hook into WIN32 file save dialog and force it to use file name from specified location
              res = base.NewWndProc(hWnd, uMsg, wParam, lParam);
            }
          }


          var fileOperationDlgParams = new FileOperationDialogParams(FileOperation.Publish);

          //proceed with check in into PW 
          if (folder.IsPwMapped)
          {
            string filePath;
            var projectFile = folder.PublishFile(fileName, out filePath, ref fileOperationDlgParams);

            // Cancel or Skip stops here with zero, even though the native save has already written
            // the file.
            if (fileOperationDlgParams.lastFileOperation == FileOperation.Cancel ||
                fileOperationDlgParams.lastFileOperation == FileOperation.Skip) return IntPtr.Zero;

            if (String.IsNullOrEmpty(projectFile))
            {
              Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_resolve_destination_path, LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error);
              return IntPtr.Zero;
            }

            // The view's parameters are copied onto the DMS document as attributes before it is
            // unlocked.
            Application.Instance.UIApp.ActiveUIDocument.ActiveView.Parameters.AttributesToDmsDocument(projectFile, folder, Dms.Provider.ActiveConnection.Environments);

            if (!Dms.Provider.Document.UnLock(projectFile)) Ump.Provider.MsgBox(LocalizedStrings.RenderDlgHook_NewWndProc_Cannot_check_in_file_ + Path.GetFileName(fileName),
              LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error);
          }
          // A folder can be both PW-mapped and share-mapped, and the same variable is passed by
          // ref to both publishes.
          if (folder.IsProjectShareMapped)
          {
            PwdiProjectPresentation.ProjectShare.File sharedFile = folder.PublishFileToShare(fileName, ref fileOperationDlgParams);
            if (fileOperationDlgParams.lastFileOperation == FileOperation.Cancel ||
                fileOperationDlgParams.lastFileOperation == FileOperation.Skip) return IntPtr.Zero;

            if(null == sharedFile) Ump.Provider.MsgBox(LocalizedStrings.RenderDlgHook_NewWndProc_Cannot_check_in_file_,
              LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error);
          }

          using (var updater = new ProjectFolderUpdated(Application.Instance.ProjectDocument, folder))
          {
            // A lambda is used so that the view model is read when needed rather than captured
            // now.
            updater.viewModelGetter = () => Application.Instance.ProjectViewModel;
            updater.NeedUpdate = true; // need to update tree            
          }

          // The result returned is that of the native procedure's hooked call, not the publish
          // outcome.
          return res;

        }
      }
      // All other messages, WM_CLOSE and Render clicks included, reach the original procedure.
      return base.NewWndProc(hWnd, uMsg, wParam, lParam);
    }
  }
}
