/*
 * Subclasses the window procedure of the Revit render dialog, recognised as a dialog holding both
 * an export and a render button. HaveRenderedView becomes true when Render is clicked and false
 * when the dialog is found or destroyed, refreshing command availability on each change. Clicking
 * Export opens a PublishDialog instead: choosing disk lets the normal export run, otherwise the
 * image is saved into a temporary folder through a FileNameHook on the save dialog, published to
 * the chosen folder's Pw, share or local mapping, and the folder is refreshed.
 */
using Messages = PwdiProjectPresentation.Messages;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Interop;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.Editors;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;


namespace ProjectPlugin.IntegratedCmdHandlers
{
  class RenderDlgHook : WndProcHook, IHook
  {
    /// <summary>
    /// These control ids both identify the render dialog in ProcessWindow and route WM_COMMAND
    /// clicks in NewWndProc.
    /// </summary>
    const int Render_ExportBtn = 0x07FF;
    const int Render_RenderBtn = 0x07E1;


    /// <summary>
    /// Backing value shared by all instances; only assignments through the property below notify
    /// the view model.
    /// </summary>
    public static bool _haveRenderedView = false;
    public static bool HaveRenderedView
    {
      get
      {
        return _haveRenderedView;
      }
      set
      {
        // The view model is asked to refresh command availability only when the value actually
        // changes.
        if (_haveRenderedView != value)
        {
          _haveRenderedView = value;
          if (null != Application.Instance.ProjectViewModel)          
            Application.Instance.ProjectViewModel.UpdateCommandsAvailability();
        }
      }
    }

    public WinHooks WinHook { get; set; }

    /// <summary>
    /// Ignores any window that is not a dialog or lacks either button; on a match it stops the
    /// window search by unhooking and subclasses the dialog.
    /// </summary>
    public void ProcessWindow(IntPtr hwnd)
    {
      if (!Win32.IsDialog(hwnd))
        return;

      if (IntPtr.Zero == Win32.GetDlgItem(hwnd, Render_ExportBtn) ||
          IntPtr.Zero == Win32.GetDlgItem(hwnd, Render_RenderBtn))
        return;


      // A newly found dialog has not rendered anything yet.
      HaveRenderedView = false;
      WinHook.UnHook();
      Attach(hwnd);
    }

    /// <summary>
    /// Returns IntPtr.Zero to swallow the Export click whenever the publish is cancelled or fails,
    /// and otherwise the original procedure's result.
    /// </summary>
    private IntPtr ExportRender(IntPtr hWnd, uint uMsg, IntPtr wParam, IntPtr lParam)
    {
      // Without a project document the Export click is passed straight to the original procedure.
      if (null == Application.Instance.ProjectDocument)
        return base.NewWndProc(hWnd, uMsg, wParam, lParam);

      // The dialog offers four image types, with JPEG selected first.
      List<PublishTypeDescr> types = new List<PublishTypeDescr>()
      {
        new PublishTypeDescr() { Ext = ".jpg", Description = LocalizedStrings.RenderDlgHook_NewWndProc_JPEG_Files },
        new PublishTypeDescr() { Ext = ".png", Description = LocalizedStrings.RenderDlgHook_NewWndProc_Portable_Network_Graphics },
        new PublishTypeDescr() { Ext = ".bmp", Description = LocalizedStrings.RenderDlgHook_NewWndProc_Bitmap_Files },
        new PublishTypeDescr() { Ext = ".tif", Description = LocalizedStrings.RenderDlgHook_NewWndProc_TIFF_Files }
      };
      
      var attributes = RevitUtils.GetAttributes((Application.Instance.UIApp.ActiveUIDocument.ActiveView as Autodesk.Revit.DB.Element).Parameters, false, true);
      PublishDialog publishDlg = new PublishDialog(hWnd);
      publishDlg.PublishVM = new PublishVM(Application.Instance.ProjectDocument.Project, FolderRole.Renderings)
      {
        Name = RevitUtils.GetFilenameForView(Application.Instance.UIApp.ActiveUIDocument.ActiveView),
        Types = types,
        SelectedType = types[0],
      };

      // Only an explicit false result swallows the click; the original export does not run.
      if (false == publishDlg.ShowDialog())
        return IntPtr.Zero;

      if (publishDlg.PublishVM.FromDiskSelected)
      {
        // Classic integration is disabled only while the original export runs and is restored when
        // this scope ends.
        using var disable = new Utils.ClassicIntegration.Disable();
        return base.NewWndProc(hWnd, uMsg, wParam, lParam);
      }

      PwdiProject.ProjectFolder folder = publishDlg.PublishVM.Location;

      using TemporaryFolder tempFolder = TemporaryFolder.Create();
      // Without a temporary folder the export cannot be redirected, so the click is swallowed
      // after an error box.
      if (null == tempFolder)
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_create_temporary_folder, LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error,
          MessageBoxButton.OK, MessageBoxImage.Hand);
        return IntPtr.Zero;
      }

      // Only the file-name part of DestinationFileName is kept and placed in the temporary folder,
      // then passed through the target folder's naming rule.
      string filepath = Path.Combine(tempFolder.Path, Path.GetFileName(publishDlg.PublishVM.DestinationFileName));
      filepath = folder.GetFilePathByRule(filepath, attributes);
      try
      {
        // An existing file at the target is deleted first; if that throws, the export is
        // abandoned.
        if (File.Exists(filepath))
          File.Delete(filepath);
      }
      catch(Exception)
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.RenderDlgHook_NewWndProc_Cannot_access_file_ + Path.GetFileName(filepath), LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error,
          MessageBoxButton.OK, MessageBoxImage.Hand);
        return IntPtr.Zero;
      }

      //Catch the save dialog
      FileNameHook fileNameHook = new FileNameHook(0x32CE, true, false);
      // The hook lives only inside the using block around the original procedure, so it covers the
      // save dialog opened during that call.
      fileNameHook.FileNameToSelect = filepath;

      IntPtr result;
      using (WinHooks hook = new WinHooks(fileNameHook))
      {
        using var disable = new Utils.ClassicIntegration.Disable();
        // The original procedure's result is kept and returned only after the file has been
        // published.
        result = base.NewWndProc(hWnd, uMsg, wParam, lParam);
      }

      // A fresh operParams per export starts at CreateVersion; Cancel or Skip in a publish
      // swallows the result.
      FileOperationDialogParams operParams = new FileOperationDialogParams(FileOperation.CreateVersion, false, true);

      // Pw mapping takes precedence; otherwise a share mapping, and only then the local mapping,
      // is used.
      if (folder.IsPwMapped)
      {
        string filter = null;
        string pwPath = folder.PublishFile(filepath, out filter, ref operParams);
        if (operParams.lastFileOperation == FileOperation.Cancel || operParams.lastFileOperation == FileOperation.Skip)
          return IntPtr.Zero;

        // An empty Pw path means the upload did not resolve, so an error is shown and no refresh
        // happens.
        if (string.IsNullOrEmpty(pwPath))
        {
          Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishFamilyCommand_Execute_Cannot_resolve_destination_path, LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error,
            MessageBoxButton.OK, MessageBoxImage.Hand);
          return IntPtr.Zero;
        }

        //write attributes
        RevitUtils.AttributesToDmsDocument((Application.Instance.UIApp.ActiveUIDocument.ActiveView as Autodesk.Revit.DB.Element).Parameters, pwPath, folder, Dms.Provider.ActiveConnection.Environments);
        // A failed unlock shows an error but still lets the folder refresh and the original result
        // be returned.
        if (!Dms.Provider.Document.UnLock(pwPath, true))
          Messages.Ump.Provider.MsgBox(LocalizedStrings.RenderDlgHook_NewWndProc_Cannot_check_in_file_ + Path.GetFileName(filepath), LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error,
            MessageBoxButton.OK, MessageBoxImage.Hand);
      }
      else
      {
        bool res = false;
        if (folder.IsProjectShareMapped)
          res = folder.PublishFileToShare(filepath, ref operParams) != null;
        else // File is mapped to local
          res = !string.IsNullOrEmpty(folder.PublishFileToLocal(filepath, ref operParams));

        // Cancel or Skip returns before the success check, so no error box is shown for them.
        if (operParams.lastFileOperation == FileOperation.Cancel || operParams.lastFileOperation == FileOperation.Skip)
          return IntPtr.Zero;

        if (!res)
        {
          Messages.Ump.Provider.MsgBox(LocalizedStrings.RenderDlgHook_NewWndProc_Cannot_check_in_file_ + Path.GetFileName(filepath), LocalizedStrings.RenderDlgHook_NewWndProc_Publish_Error,
            MessageBoxButton.OK, MessageBoxImage.Hand);
          return IntPtr.Zero;
        }
      }

      // The scope object only requests a folder refresh, so the new rendering appears in the
      // folder view.
      using (ProjectFolderUpdated foldermgr = new ProjectFolderUpdated(Application.Instance.ProjectDocument, folder)
      {
        viewModelGetter = () => { return Application.Instance.ProjectViewModel; }
      })
      {
        foldermgr.NeedUpdate = true;
      }

      return result;
    }
    /// <summary>
    /// Intercepts destroy and command messages and passes everything else, including the Render
    /// click, on to the original procedure.
    /// </summary>
    public override IntPtr NewWndProc(IntPtr hWnd, uint uMsg, IntPtr wParam, IntPtr lParam)
    {
      const uint Message_WM_DESTROY = 0x0010;
      const uint Message_WM_COMMAND = 0x0111;
      if (Message_WM_DESTROY == uMsg)
        HaveRenderedView = false;

      if (Message_WM_COMMAND == uMsg)
      {
        // Only the low 16 bits of wParam carry the control id, so a notification code in the high
        // word does not affect the comparison.
        int controlId = wParam.ToInt32() & 0xFFFF;
        if (Render_RenderBtn == controlId)
          HaveRenderedView = true;
        else if (Render_ExportBtn == controlId)
          return ExportRender(hWnd, uMsg, wParam, lParam);
      }

      return base.NewWndProc(hWnd, uMsg, wParam, lParam);
    }
  }
}
