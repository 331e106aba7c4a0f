/*
 * Adds Outlook 15.0 and 16.0 support to the events processor, covering explorer ribbon XML, new
 * explorer windows and the two explorer save buttons. InitializeApplication must run first,
 * because CustomRibbonUI reads the m_application it stores. Each new explorer gets an
 * OutlookExplorerWrapper, and its selection changes invalidate both buttons. The ribbon then calls
 * PWButtonEnabled again, which checks the current selection through OutlookItemWrapper. Clicks go
 * to the save-attachments or save-item handlers, and contexts that are not explorers go to the
 * base class.
 */
using System.Collections.Generic;
using Microsoft.Win32;

using Microsoft.Office.Core;
using Excel = Microsoft.Office.Interop.Excel;
using Word = Microsoft.Office.Interop.Word;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using Msproject = Microsoft.Office.Interop.MSProject;
using Outlook = Microsoft.Office.Interop.Outlook;
using Office = Microsoft.Office.Core;

namespace PWOfficeAddInImpl
{
  internal partial class Outlook14EventsProcessor : Outlook12EventsProcessor
  {
    private partial class OutlookExplorerWrapper
    {
      /// <summary>
      /// Invalidating both controls makes the ribbon call PWButtonEnabled for them again, so their
      /// state follows the selection; with no connector or ribbon UI nothing is refreshed.
      /// </summary>
      private void OnSelectionChange() // new selection in the explorer
      {
        using (new ScopesLogger())
        {
          if (null == m_connector)
            return;
          IRibbonUI ribbonUI = m_connector.GetRibbonUI();
          if (null == ribbonUI)
            return;
          ribbonUI.InvalidateControl("AttachmentsSaveToPW");
          ribbonUI.InvalidateControl("MailItemSaveToPW");
        }
      }

      private Outlook.ExplorerClass m_explorer; // it is better to use Interop.ExplorerClass 'cause it declared on explorer events (hidden in Explorer)
      private OfficeConnectorBase m_connector;
      private static List<OutlookExplorerWrapper> s_explorerWrappers = new List<OutlookExplorerWrapper>();
    } // OutlookExplorerWrapper class


    protected override void InitializeApplication(object officeApplication)
    {
      using (new ScopesLogger())
      {
        Outlook.Application outlook = officeApplication as Outlook.Application;
        if (null == outlook)
          throw new EventsProcessorInitializationException("Could not cast officeApplication to Outlook.Application");
        // Only the major version prefix matters, so "16.0.x" passes and "14.0.x" throws, leaving
        // m_application unset.
        if (!outlook.Version.StartsWith("15.0") && !outlook.Version.StartsWith("16.0"))
          throw new EventsProcessorInitializationException("Outlook.Application version " + outlook.Version + " is not supported by this processor");
        m_application = outlook;
      }
    }

    public override string CustomRibbonUI (string ribbonID)
    {
      using (new ScopesLogger())
      {
        // Only the explorer ribbon gets version-specific markup; other ribbon IDs use the base
        // class.
        if ("Microsoft.Outlook.Explorer" != ribbonID)
          return base.CustomRibbonUI(ribbonID);
        if (m_application.Version.StartsWith("15.0"))
          return m_resManager.GetParsedString("Microsoft_Outlook_15_Explorer");

        if (m_application.Version.StartsWith("16.0"))
          return m_resManager.GetParsedString("Microsoft_Outlook_16_Explorer");

        // Reached for any version not starting with "15.0" or "16.0".
        return m_resManager.GetParsedString("Microsoft_Outlook_14_Explorer");
      }
    }

    // specific IEventsProcessor overloads

    protected override void OnNewExplorer(Outlook.Explorer explorer)
    {
      using (new ScopesLogger())
      {
        Outlook.ExplorerClass explorerClass = (Outlook.ExplorerClass)explorer;
        if (null == explorerClass)
          return;
        // The wrapper is not stored in this method.
        new OutlookExplorerWrapper(explorerClass, m_parent);
      }
    }

    public override bool PWButtonEnabled(IRibbonControl control)
    {
      using (new ScopesLogger())
      {
        // Non-explorer contexts, such as inspectors, keep the base class behaviour.
        if (!(control.Context is Outlook.Explorer))
        {
          return base.PWButtonEnabled(control);
        }
        Outlook.ExplorerClass explorer = (Outlook.ExplorerClass)control.Context;
        if (null == explorer)
          return false;

        OutlookItemWrapper item;
        Outlook.Attachments attachments;
        // Each query builds a fresh OutlookItemWrapper from the current selection; unknown control
        // IDs stay disabled.
        switch (control.Id)
        {
          case "AttachmentsSaveToPW":
            item = new OutlookItemWrapper((Outlook.Explorer)explorer);
            attachments = item.GetAttachments();
            // A null collection or a Count of 0 disables the button, so it is enabled only when
            // there is at least one attachment.
            return ((null != attachments) && (0 < attachments.Count));
          case "MailItemSaveToPW":
            item = new OutlookItemWrapper((Outlook.Explorer)explorer);
            return item.canSaveItem;
        }
        return false;
      }
    }

    public override void PWButtonClicked(IRibbonControl control)
    {
      using (new ScopesLogger())
      {
        if (!(control.Context is Outlook.Explorer))
        {
          base.PWButtonClicked(control);
          return;
        }
        switch (control.Id)
        {
          case "AttachmentsSaveToPW":
            OnPWSaveAttachmentsFromExplorer((Outlook.ExplorerClass)(control.Context));
            break;
          case "MailItemSaveToPW":
            // A ribbon click always starts with the shift state false; it is passed by reference,
            // so the handler may change it.
            bool shiftKeyState = false;
            OnPWSaveItemFromExplorer((Outlook.ExplorerClass)(control.Context), ref shiftKeyState);
            break;
        }
      }
    }
  } // class
} // namespace
