/*
 * Exposes integration state and document actions through IBasicIntegrationServices by forwarding
 * every member to one of two singletons: DS.DocStorage.Instance for connection, working directory
 * and document access, and RevitPlugin.Instance for command and event-suppression flags. The class
 * keeps no state of its own, so each getter and setter reads or writes the singleton directly, and
 * every member is virtual so a subclass can replace any forwarding.
 */
using DS;
using ProjectPlugin.Utils;
using System.Windows.Forms;

using Autodesk.Revit.DB;

using Autodesk.Revit.ApplicationServices;


namespace PWRevitIntegr
{
  public class BasicIntegrationServices : IBasicIntegrationServices
  {
    public virtual bool IntegrationEnabled 
    {
      get
      {
        return DS.DocStorage.Instance.IntegrationEnabled;
      }
      set
      {
        DS.DocStorage.Instance.IntegrationEnabled = value;
      }
    }

    public virtual bool IsConnected
    {
      get
      {
        return DS.DocStorage.Instance.IsConnected();
      }
    }

    public virtual string WorkingDirectory
    {
      get
      {
        return DS.DocStorage.Instance.WorkingDirectory;
      }
    }

    public virtual void OpenDocument(string odmaid, bool readOnly)
    {
      DS.DocStorage.Instance.OpenDocumentInApplication(odmaid, readOnly);
    }

    public virtual string GetLocalPathByOdmaid(string odmaid)
    {
      return DS.DocStorage.Instance.GetLocalPathByOdmaid(odmaid);
    }

    public virtual void SaveOrSyncActiveDocument()
    {
      Document doc = Utils.GetCurrentDocument();
      // Does nothing when there is no current document; workshared documents (central file or
      // local copy) are synchronized through SyncWithCentral called via its SaveToCentral cast,
      // and any other document is saved with SaveCmd.
      if (null != doc)
      {
        if (Utils.IsCentralFile(doc) || Utils.IsLocalCopy(doc))
        {
          SyncWithCentral syncClass = new SyncWithCentral();
          ((SaveToCentral)syncClass).Execute(); // the same
        }
        else
        {
          SaveCmd savecmd = new SaveCmd();
          savecmd.Execute();
        }
      }
    }

    public virtual bool CommandInProgress
    {
      get
      {
        return RevitPlugin.Instance.CommandInProgress;
      }
      set
      {
        RevitPlugin.Instance.CommandInProgress = value;
      }
    }

    public virtual bool DoNotPerformOpenCloseEvents
    {
      get
      {
        return RevitPlugin.Instance.DoNotPerformOpenCloseEvents;
      }
    }

    public virtual bool ARI_SkipEventsProcessing 
    {
      get
      {
        return RevitPlugin.Instance.ARI_SkipEventsProcessing;
      }
      set
      {
        RevitPlugin.Instance.ARI_SkipEventsProcessing = value;
      }
    }

  }
}
