/*
 * Static entry points that connect the host with the plugin. They check whether a document belongs
 * to a project, resolve a link path to a project attachment and open it, and reload all links of
 * the active document through the reload-all handler. They also forward startup and shutdown to
 * one shared RevitApplication, add two ribbon buttons with key tips, and find the main Afx window
 * of the current process. SilentDocumentOpen and Basic are plain static values that other code
 * sets and reads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using System.IO;
using System.Diagnostics;
using ZalteRen;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.ProjectCmdHandlers;
using ProjectPlugin.Utils;

namespace ProjectPlugin.Utils
{
  public static class IntegrationServices
  {
    /// <summary>
    /// Created once, when the type is initialized; OnStartup and OnShutdown both forward to this
    /// same instance.
    /// </summary>
    static RevitApplication _app = new RevitApplication();

    static bool silentDocumentOpen = false;
    static IBasicIntegrationServices basic;

    /// <summary>
    /// Returns the attachment of the document's project item whose mapped path equals path. It
    /// returns null when the document has no project item, when the item's folder role is not
    /// ExchangeDocs, or when no attachment matches.
    /// </summary>
    private static Attachment GetAttachment(Document doc, string path)
    {
      using (new ZalteRenPresentation.ScopesLogger())
      {
        ProjectItem projectItem = doc.GetProjectItem(true, true);
        if (projectItem != null && projectItem.ParentFolder.FolderRole == FolderRole.ExchangeDocs)
        {
          // Both sides go through GetFullPath and are compared ignoring case, so paths written
          // differently for the same file still match.
          path = System.IO.Path.GetFullPath(path);
          foreach (Attachment att in projectItem.Attachments.Where(att => att.ProjectItem != null))
          {
            bool isLocal;
            string mappedPath = Application.Instance.ProjectDocument.GetMappedPath(att.ProjectItem, false, out isLocal, false);
            // Attachments with no mapped path are skipped.
            if (!string.IsNullOrEmpty(mappedPath))
            {
              if (0 == string.Compare(System.IO.Path.GetFullPath(mappedPath), path, true))
              {
                return att;
              }
            }
          }
        }

        return null;
      }
    }

    public static bool IsDocumentBelongToAdvancedProject(Document doc)
    {
        using (new ZalteRenPresentation.ScopesLogger())
        {
            // A document counts if it has either an associated project or a project item.
            return doc.GetAssociatedProject() != null || doc.GetProjectItem(false, false) != null;
        }
    }

    public static bool IsProjectLink(Document doc, string path)
    {
      using (new ZalteRenPresentation.ScopesLogger())
      {
        return GetAttachment(doc, path) != null;
      }
    }

    public static bool OpenLink(Document doc, String path, bool eventContext)
    {
      using (new ZalteRenPresentation.ScopesLogger())
      {
        Attachment attachment = GetAttachment(doc, path);
        if (attachment != null)
        {
          // A non-empty Version on the project item is passed to the open handler as a history
          // open.
          bool isHistory = !String.IsNullOrEmpty(attachment.ProjectItem.Version);
          var handler =
            new OpenAttachmentCommandGarlavelHandler(isHistory, false, eventContext);
          // Only WillStart is called, and its result is returned.
          return handler.WillStart(attachment);
        }
        return false;
      }
    }

    public static bool SilentDocumentOpen
    {
      get { return silentDocumentOpen; }
      set { silentDocumentOpen = value; }
    }

    public static bool CanReloadLinks
    {
      get
      {
        // Returns false when there is no active document or project item; otherwise the reload-all
        // handler's CanExecute decides.
        if (null == Application.Instance.UIApp.ActiveUIDocument || null == Application.Instance.UIApp.ActiveUIDocument.Document)
          return false;
        ProjectItem projItem = Application.Instance.UIApp.ActiveUIDocument.Document.GetProjectItem(false, false);
        if (null == projItem)
          return false;

        // The comparison with true turns a null bool? into false.
        return new ReloadAllAttachmentCommandGarlavelHandler().CanExecute(projItem) == true;
      }
    }

    /// <summary>
    /// Reads ActiveUIDocument without a null check; CanReloadLinks performs that check.
    /// </summary>
    public static void DoReloadLinks()
    {
      ProjectItem projItem = Application.Instance.UIApp.ActiveUIDocument.Document.GetProjectItem(false, false);
      if (null == projItem)
        return;
      // Calls Ended directly, so the WillStart check for an empty attachment list does not apply
      // here.
      new ReloadAllAttachmentCommandGarlavelHandler().Ended(projItem);
    }


    public static Result OnStartup(UIControlledApplication application)
    {
      return _app.OnStartup(application);
    }

    public static Result OnShutdown(UIControlledApplication application)
    {
      return _app.OnShutdown(application);
    }

    /// <summary>
    /// The button class names and images come from this assembly. Key tips are then set on the
    /// matching items of the ribbon tab, because those items are reached through the
    /// Autodesk.Windows types.
    /// </summary>
    public static void AddRibbonItems(RibbonTab bentleyRibbon, Autodesk.Revit.UI.RibbonPanel integrationPanel)
    {
      Autodesk.Revit.UI.RibbonPanel garlavelRibbonPanel = integrationPanel;

      var dllLoc = Assembly.GetExecutingAssembly().Location;
      string uri = string.Format("pack://application:,,,/{0};component/", Path.GetFileNameWithoutExtension(dllLoc));

      var projectButtonData = new PushButtonData(LocalizedStrings.Project, LocalizedStrings.Project,
        dllLoc, @"ProjectPlugin.ZalteRenBrowserCommand")
      {
        AvailabilityClassName = "ProjectPlugin.ZalteRenBrowserCommandAvailability",
        LargeImage =
          new System.Windows.Media.Imaging.BitmapImage(new Uri(uri + "Images/project_32.png")),
        Image = new System.Windows.Media.Imaging.BitmapImage(new Uri(uri + "Images/project_16.png")),
        ToolTip = LocalizedStrings.Application_InitialiseUi_Open_project_window
      };
      garlavelRibbonPanel.AddItem(projectButtonData);
      var attrToDocumentButtonData = new PushButtonData(LocalizedStrings.Application_InitialiseUi_, LocalizedStrings.Application_InitialiseUi_,
        dllLoc, @"ProjectPlugin.AttrToDocumentCommand")
      {
        LargeImage =
          new System.Windows.Media.Imaging.BitmapImage(new Uri(uri + "Images/attrtodocument_32.png")),
        Image = new System.Windows.Media.Imaging.BitmapImage(new Uri(uri + "Images/attrtodocument_16.png")),
        ToolTip = LocalizedStrings.Application_InitialiseUi_Updates_current_document_attributes
      };
      garlavelRibbonPanel.AddItem(attrToDocumentButtonData);
      garlavelRibbonPanel.AddSeparator();
      foreach (Autodesk.Windows.RibbonPanel panel in bentleyRibbon.Panels)
      {
        // The panel is matched by comparing its Source.Title with the Revit API panel name; only
        // the first match is handled, because of the break.
        if (!string.Equals(panel.Source.Title, garlavelRibbonPanel.Name))
          continue;
        foreach (Autodesk.Windows.RibbonItem item in panel.Source.Items)
        {
          if (string.Equals(item.Text, LocalizedStrings.Project))
            item.KeyTip = "P";
          if (string.Equals(item.Text, LocalizedStrings.Application_InitialiseUi_))
            item.KeyTip = "A";
          // The Issues item is not added here; it gets a key tip only if it is already in the
          // panel.
          if (string.Equals(item.Text, LocalizedStrings.Application_InitialiseUi_Issues))
            item.KeyTip = "S";
        }
        break;
      }
    }

    public static IBasicIntegrationServices Basic
    {
      get { return basic; }
      set { basic = value; }
    }

    /// <summary>
    /// Among the windows that Win32.GetChildWindows returns for IntPtr.Zero, returns the first one
    /// that belongs to this process, has a class name starting with "Afx" and has a child whose
    /// class name starts with "MDI". Returns IntPtr.Zero when no window matches.
    /// </summary>
    public static IntPtr FindMainAfxWindow()
    {
      IntPtr hwnd;
      int processId = Process.GetCurrentProcess().Id;

      List<IntPtr> children = Win32.GetChildWindows(IntPtr.Zero);

      foreach (IntPtr child in children)
      {
        IntPtr childProcessID;
        Win32.GetWindowThreadProcessId(child, out childProcessID);
        // The window's owning process id comes back as an IntPtr and is compared as a long.
        if (childProcessID.ToInt64() != processId)
        {
          continue;
        }
        else if (!Win32.GetClassName(child).StartsWith("Afx"))
        {
          continue;
        }

        List<IntPtr> grandchildren = Win32.GetChildWindows(child);
        if (grandchildren.Any(h => Win32.GetClassName(h).StartsWith("MDI")))
        {
          hwnd = child;
          return hwnd;
        }
        else
        {
          continue;
        }
      }
      return IntPtr.Zero;
    }
  }
}
