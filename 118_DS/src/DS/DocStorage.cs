/*
 * Keeps a process-wide registry of the documents the host application opens, saves or links
 * through the PWProvider document server. It also translates between the server's
 * working-directory paths and a DOS drive letter that aliases that directory. A lazily created
 * singleton owns the provider, subscribes to its DDE-open, reference-changed and connection-lost
 * events, and can restart itself through a one-shot timer. Most public entry points first call
 * IsConnected, which logs in on demand and maps the drive; they then run a provider dialog or open
 * call, validate the chosen file, and register the result through CreateDSDocument in a table
 * keyed by a running DocID. Initialize resets that state, and Uninitialize checks writable remote
 * documents back in, logs out and may remove the drive alias.
 */
using System;
using System.IO;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using PWIntegratorNet;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using System.Threading;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms.VisualStyles;
using System.ComponentModel;
using System.Globalization;

namespace DS
{
  public class DocStorage
  {
    /// <summary>
    /// Flag values for the Win32 DefineDosDevice call: the remove flag deletes the drive alias and
    /// the add flag creates it. MapWorkDir picks one of them from its bMap argument.
    /// </summary>
    private const uint DDD_REMOVE_DEFINITION = 0x00000002;
    private const uint DDD_ADD_DEFINITION = 0x00000000;

    /// <summary>
    /// Passed to Timer.Change, which reads it as milliseconds. ReinitEventProcessor then runs on a
    /// thread-pool thread once that delay has passed.
    /// </summary>
    private const long REINIT_DELAY_TICKS = 1000; // one second delay to allow previous DDE session uninitialization 

    /// <summary>
    /// Window handle given to the PWProvider constructor and to HtmlHelp. It must be assigned
    /// before Instance is first read, because the constructor reads it only once.
    /// </summary>
    public static System.IntPtr ApplicationHwnd = IntPtr.Zero;

    // Document storage
    private static DocStorage m_oInstance = null;
    /// <summary>
    /// All registered DsDocument objects, keyed by their boxed long DocID. CreateDSDocument is the
    /// only method that adds to it. DeleteDocument, DeleteDocumentFromServer, CloseAll, Initialize
    /// and Uninitialize remove entries, and the GetDocumentBy* lookups scan it linearly.
    /// </summary>
    private Hashtable m_htDocuments;
    /// <summary>
    /// Last DocID handed out. It is pre-incremented, so the first document after Initialize gets 1,
    /// and it returns to 0 whenever Initialize or Uninitialize clears the table.
    /// </summary>
    private long m_lDocCounter = 0;
    /// <summary>
    /// Created once in the constructor. Initialize and Uninitialize start and stop it but never
    /// replace it, so the stored event delegates keep matching the same publisher across restarts.
    /// </summary>
    internal PWIntegratorNet.PWProvider m_pProvider;
    /// <summary>
    /// Set true after the first successful MapWorkDir(true). While it is false, InitWorkDirMapping
    /// first tries to remove an existing alias. Neither Initialize, Uninitialize nor a lost
    /// connection clears it.
    /// </summary>
    private bool m_bDriveMapped = false;
    /// <summary>
    /// True once both login and drive mapping have succeeded. Initialize, Uninitialize and
    /// Provider_ServerConnectionLost clear it, and IsConnected re-derives it lazily.
    /// </summary>
    private bool m_bIsConnected = false;
    /// <summary>
    /// Stops Login from prompting again within a session and tells Logout whether there is a
    /// session to end. It is set only after a successful login or a successful DDE-driven mapping.
    /// </summary>
    private bool m_loginWasPerformed = false;
    /// <summary>
    /// Cache for WorkingDirectory, where empty means not yet fetched. InitWorkDirMapping empties it
    /// again after a failed mapping, so the provider is asked anew next time.
    /// </summary>
    private string m_sWorkDirPath = "";
    /// <summary>
    /// Cache for PWCultureCode, filled on first read.
    /// </summary>
    private string m_cultureCode = "";
    private const int HH_DISPLAY_TOPIC = 0x0000;
    /// <summary>
    /// Relative to PWInstallPath. ShowHelp joins the two by plain concatenation, so the leading
    /// backslash supplies the separator.
    /// </summary>
    private const string HelpFileName = @"\help\PWExplorer.chm";
    /// <summary>
    /// Cache for MappedDriveLetter in the form "P:", without a trailing backslash. IsPWFile and
    /// PrepareFileForOpening read this field directly, so they see an empty value until the
    /// property has been read at least once in the session.
    /// </summary>
    private string m_sMappedDriveLetter = "";

    /// <summary>
    /// Creates or removes the drive-letter alias. The alias is a DOS device definition, so other
    /// processes in the same logon session can see it.
    /// </summary>
    [DllImport("kernel32.dll")]
    private static extern bool DefineDosDevice(uint dwFlags, string lpDeviceName, string lpTargetPath);

    /// <summary>
    /// Reads the current target of a device name into the buffer and returns 0 when the name has no
    /// definition. Both MapWorkDir and the drive checks depend on that zero result.
    /// </summary>
    [DllImport("kernel32.dll")]
    private static extern int QueryDosDevice(string lpDeviceName, StringBuilder lpTargetPath, int lSize);
     
    /// <summary>
    /// Owner window for every message box, and the source of the handle passed to the provider's
    /// Login. It must be set before anything that can reach IsConnected.
    /// </summary>
    private IWin32Window m_AppWindow;
    /// <summary>
    /// Culture taken from the provider in the constructor. The constructor also assigns it to
    /// LocalizedStrings, so every localized text follows it.
    /// </summary>
    private CultureInfo m_cultureInfo;
    // DDE event handlers
    private PWProvider.DDEOpenEventHandler m_DDEOpenDelegate = null;
    /// <summary>
    /// Held in fields so that Initialize and Uninitialize add and remove the same delegate
    /// instances on every restart cycle.
    /// </summary>
    private PWProvider.ReferenceChangedEventHandler m_ReferenceChangedDelegate = null;
    private PWProvider.ConnectionLostEventHandler m_ServerConnectionLostDelegate = null;

    /// <summary>
    /// One-shot restart timer that is created disabled. Provider_DDEOpenEvent arms it, and
    /// ReinitEventProcessor disarms it as its first step.
    /// </summary>
    private System.Threading.Timer m_oReinitTimer = null;
    /// <summary>
    /// Kept in a field next to the timer that uses it.
    /// </summary>
    private TimerCallback m_oReinitTimerDelegate = null;

    /// <summary>
    /// Maps a lower-case dotted extension to a localized file-type description. Only
    /// GetOpenDialogFilterByPath reads it, to build a one-entry filter when a link is replaced.
    /// </summary>
    Hashtable m_htFileExtensions = new Hashtable() {
      {".rvt", LocalizedStrings.RVTExt},

      {".dwg", LocalizedStrings.DWGExt},
      {".dxf", LocalizedStrings.DXFExt},
      {".dgn", LocalizedStrings.DGNExt},
      {".sat", LocalizedStrings.SATExt},
      {".skp", LocalizedStrings.SKPExt},
        
      {".dwf", LocalizedStrings.DWFExt},
      {".dwfx", LocalizedStrings.DWFxExt},
     
      {".bmp",  LocalizedStrings.BitmapFilesExt},
      {".jpg", LocalizedStrings.JPGExt},
      {".jpeg", LocalizedStrings.JPEGExt},
      {".png", LocalizedStrings.PNGExt},
      {".tif", LocalizedStrings.TIFFExt},

      {".ifc", LocalizedStrings.IFCDescr},
      {".ifczip", LocalizedStrings.IFCZipDescr},
      {".ifcxml", LocalizedStrings.IFCXMLDescr},
      };

    /// <summary>
    /// Timer callback that stops the timer first so it cannot fire again, then performs a full
    /// restart. Uninitialize checks documents in, logs out and stops the provider, and Initialize
    /// starts the provider again with an empty document table. All of this runs on a thread-pool
    /// thread, not the UI thread.
    /// </summary>
    private void ReinitEventProcessor(object stateInfo)
    {
      // one-shot timer event
      m_oReinitTimer.Change(Timeout.Infinite, Timeout.Infinite);
      Uninitialize();
      Initialize();
    }

    /// <summary>
    /// Runs once, from Instance. The assembly-resolve handler is attached only while the
    /// constructor runs, which covers creating PWProvider and the first provider calls, and is
    /// detached afterwards whether setup succeeded or not. Any exception is only written to Trace,
    /// including the one raised when Initialize returns false, so the object can end up created but
    /// not initialized.
    /// </summary>
    private DocStorage()
    {
      ResolveEventHandler eh = new ResolveEventHandler(CurrentDomain_AssemblyResolve);
      AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += eh;
      AppDomain.CurrentDomain.AssemblyResolve += eh;
      try
      {
        // Initialize document storage
        m_htDocuments = new Hashtable();

        m_pProvider = new PWIntegratorNet.PWProvider("PW Revit", ApplicationHwnd);

        // create delegates for servicing DDEs
        m_DDEOpenDelegate = new PWProvider.DDEOpenEventHandler(Provider_DDEOpenEvent);
        m_ReferenceChangedDelegate = new PWProvider.ReferenceChangedEventHandler(Provider_ReferenceChanged);
        m_ServerConnectionLostDelegate = new PWProvider.ConnectionLostEventHandler(Provider_ServerConnectionLost);
        
        m_oReinitTimerDelegate = new TimerCallback(ReinitEventProcessor);
        m_oReinitTimer = new System.Threading.Timer(m_oReinitTimerDelegate, null,
                     Timeout.Infinite, Timeout.Infinite);

        // Loaded before Initialize and before any drive-letter lookup, because MappedDriveLetter
        // can fall back to Configuration.MappedDriveLetter.
        Configuration.Load();

        m_cultureInfo = new CultureInfo(m_pProvider.CurrentWinCultureCode);
        LocalizedStrings.Culture = m_cultureInfo;

        // A false result is turned into an exception so that the catch below traces it.
        if (!Initialize())
          throw new ApplicationException("Unable to intialize document storage");
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine("Document storage initialization failed:" + ex.Message.ToString() + " " + ex.StackTrace.ToString());
      }
      // Detached on both the success and failure paths, since the catch above does not rethrow.
      AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= eh;
      AppDomain.CurrentDomain.AssemblyResolve -= eh;
    }

    /// <summary>
    /// Starts the provider and wires up its events. If the provider fails to start it returns false
    /// without subscribing anything. It then resets every per-session cache and flag and empties
    /// the document table, so calling it on a live session drops registered documents without
    /// checking them in. DisableDSSwitchOnRelogin is set true here and back to false in
    /// Uninitialize.
    /// </summary>
    public bool Initialize()
    {
      if (!m_pProvider.Initialize())
        return false;

      m_pProvider.OpenFromPWEEvent += m_DDEOpenDelegate;
      m_pProvider.ReferenceChanged += m_ReferenceChangedDelegate;
      m_pProvider.ServerConnectionLost +=m_ServerConnectionLostDelegate;

      m_pProvider.DisableDSSwitchOnRelogin = true;

      m_htDocuments.Clear();
      m_sWorkDirPath = "";
      m_lDocCounter = 0;

      m_bIsConnected = false;
      m_loginWasPerformed = false;

      m_sMappedDriveLetter = "";

      return true;
    }

    /// <summary>
    /// Tears a session down in a fixed order. Events are detached first so no DDE or reference
    /// callback arrives mid-shutdown. The drive alias is removed while the working directory is
    /// still cached, and the DDE server stops. CloseAll then checks in writable remote documents
    /// while the session is still open, and only after that do Logout and provider shutdown run.
    /// The method always returns true.
    /// </summary>
    public bool Uninitialize()
    {
      bool bResult = true;

      m_pProvider.OpenFromPWEEvent -= m_DDEOpenDelegate;
      m_pProvider.ReferenceChanged -= m_ReferenceChangedDelegate;
      m_pProvider.ServerConnectionLost -= m_ServerConnectionLostDelegate;

      // Only done when connected, because m_bIsConnected becomes true only after
      // InitWorkDirMapping has mapped the drive.
      if (m_bIsConnected)
        UnmapWorkDir();

      m_pProvider.StopDDEServer();

      m_pProvider.DisableDSSwitchOnRelogin = false;

      CloseAll();
      m_pProvider.Logout("");

      m_pProvider.Uninitialize();

      m_sWorkDirPath = "";
      m_lDocCounter = 0;

      m_bIsConnected = false;
      m_loginWasPerformed = false;

      m_sMappedDriveLetter = "";

      m_htDocuments.Clear();

      return bResult;
    }

    /// <summary>
    /// Removes the drive alias unless another process with the name tested below is running; the
    /// test is case-insensitive and excludes this process. The alias is a session-wide DOS device
    /// that such a process may still be using.
    /// </summary>
    private void UnmapWorkDir()
    {
      // is other instances of Revit are running - don't unmap
      bool bAnotherRevitRunning = false;

      // Only the process Id is compared. A single other match is enough to keep the alias.
      Process[] aProcesses = Process.GetProcesses();
      foreach (Process proc in aProcesses)
      {
        if ("revit" == proc.ProcessName.ToLower() &&
            proc.Id != Process.GetCurrentProcess().Id)
        {
          bAnotherRevitRunning = true;
          break;
        }
      }

      if (!bAnotherRevitRunning)
        MapWorkDir(false);
    }

    /// <summary>
    /// Forwards a server reference update to ReferencesChanged subscribers. Each updated reference
    /// ODMAID is turned into a local path, and any that resolve to empty are dropped. The master is
    /// looked up by its working-directory path, and if it is registered its local copy is looked up
    /// too. Both documents can be null, and bCalledByServer is always true on this path.
    /// </summary>
    private void Provider_ReferenceChanged(object sender, string sMasterPath, List<string> sUpdatedRefsList)
    {
      using (Logger oLogger = new Logger())
      {
        if (ReferencesChanged != null)
        {
          List<string> localPathList = new List<string>(0);
          foreach (string sODMAID in sUpdatedRefsList)
          {
            string sLocalLinkPath = m_pProvider.ODMAIDToLocalPath(sODMAID);
            if (!string.IsNullOrEmpty(sLocalLinkPath))
              localPathList.Add(sLocalLinkPath);
          }

          DsDocument masterDoc = GetDocumentByWorkDir(sMasterPath);
          DsDocument localCopyDoc = null;
          if (masterDoc != null)
            localCopyDoc = GetLocalCopyDoc(masterDoc);

          ReferencesChanged(masterDoc, true, localPathList, localCopyDoc);
        }
      }
    }

    /// <summary>
    /// Raised by Provider_DDEOpenEvent with a freshly registered DsDocument. It is invoked there
    /// without a subscriber check, so a handler must be attached before DDE requests can arrive.
    /// </summary>
    public event OpenDocFromPWEventHandler OpenDocFromPWEvent;
    /// <summary>
    /// Raised, only when subscribed, from DsDocument notifications through
    /// Document_WorksharedFileChanged and Document_WorksharedFileLocked, together with the local
    /// copy found by GetLocalCopyDoc.
    /// </summary>
    public event WorksharedFileChangedEventHandler WorksharedFileChanged;
    public event WorksharedFileLockedEventHandler WorksharedFileLocked;
    public event ReferencesChangedEventHandler ReferencesChanged;
    /// <summary>
    /// Raised only through ValidateRibbonState, which needs at least one subscriber to exist.
    /// </summary>
    public event EventHandler ValidateRibbonStateEvent;


    /// <summary>
    /// Lets other code ask subscribers to refresh the ribbon state. The sender is this storage and
    /// the args are null.
    /// </summary>
    public void ValidateRibbonState()
    {
      ValidateRibbonStateEvent(this, null);
    }
    /// <summary>
    /// Opens an ODMAID for writing and asks the user to retry until the provider returns a path. If
    /// the user picks anything other than Retry, an empty string is returned. The prompt text is
    /// chosen once from the incoming bIsReadOnly. On each attempt the provider can change
    /// bIsReadOnly and bCancelled through the refs, and forceWriteOpen is passed through unchanged.
    /// </summary>
    public string OpenDocumentReadWriteWithRetry(string odmaid, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled, bool forceWriteOpen)
    {
      using (Logger oLogger = new Logger())
      {
        string sPath = "";
        string sMessage = bIsReadOnly ? LocalizedStrings.CannotCopyOutDocumentWithRetry : LocalizedStrings.CannotCheckOutDocumentWithRetry;
        do
        {
          sPath = m_pProvider.OpenDocumentReadWrite(odmaid, ref bIsReadOnly, true, ref bCancelled, forceWriteOpen);
          if (sPath == "")
          {
            if (System.Windows.Forms.DialogResult.Retry != System.Windows.Forms.MessageBox.Show(
                  DocStorage.Instance.AppWindow,
                  sMessage,
                  LocalizedStrings.GeneralDlgTitle,
                  System.Windows.Forms.MessageBoxButtons.RetryCancel,
                  System.Windows.Forms.MessageBoxIcon.Question))
              break;
          }
        } while (sPath == "");
        return sPath;
      }
    }

    /// <summary>
    /// Handles an open request that arrives from the server through DDE. Write access is used when
    /// e.ReadOnly is false, or when it is null and the document is checked out to the current user.
    /// The method first deals with a disabled integration, then ensures a connection, then
    /// registers a DsDocument typed by its extension. Finally it hands that document to
    /// OpenDocFromPWEvent.
    /// </summary>
    private void Provider_DDEOpenEvent(object sender, PWProvider.OpenEventArgs e)
    {
      using (Logger oLogger = new Logger())
      {
        bool bIsReadOnly = false;
        bool bCancelled = false;
        string sLocalLinkPath = "";

        // if integration switched off - ask for user confirmation
        if (!IntegrationEnabled)
        {
          // If the user declines enabling the integration, the request is still served at provider
          // level: the document is opened and closed at once, no DsDocument is registered, and a
          // delayed restart is scheduled on the timer instead of inside this callback. Answering
          // Yes turns the integration on and the method continues.
          if (System.Windows.Forms.DialogResult.No == System.Windows.Forms.MessageBox.Show(
            DocStorage.Instance.AppWindow,
            LocalizedStrings.IntegrationDisabledQuestion,
            LocalizedStrings.GeneralDlgTitle,
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question))
          {
            if ((e.ReadOnly.HasValue && !(bool)e.ReadOnly) // incremental saving - Reload Latest / Obtain & Edit 
                ||
                (!e.ReadOnly.HasValue && m_pProvider.IsOutToMe(e.OdmaID)) // snapshots -  if opened file is checked out to current user
                )
              sLocalLinkPath = OpenDocumentReadWriteWithRetry(e.OdmaID, ref bIsReadOnly, true, ref bCancelled, true);
            else
              sLocalLinkPath = m_pProvider.OpenDocumentReadonly(e.OdmaID, false);

            // CloseDocument is given the local path resolved from the ODMAID, not the ODMAID
            // itself.
            if (!string.IsNullOrEmpty(sLocalLinkPath))
            {
              m_pProvider.CloseDocument(m_pProvider.ODMAIDToLocalPath(e.OdmaID));
            }

            // starts reinit timer     
            m_oReinitTimer.Change(REINIT_DELAY_TICKS, Timeout.Infinite);
            return;
          }
          else
          {
            IntegrationEnabled = true;
          }
        }

        // Try to login
        if (false == m_bIsConnected)
        {
          // A DDE-driven connect calls InitWorkDirMapping directly instead of Login, so no login
          // prompt from Login is shown on this path.
          m_bIsConnected = InitWorkDirMapping();

          // If mapping fails, the request is again served only at provider level. The document is
          // opened under the same write-access rule, closed unless the user cancelled, and the
          // session is logged out.
          if (!m_bIsConnected)
          {
            if ((e.ReadOnly.HasValue && !(bool)e.ReadOnly) // incremental saving - Reload Latest / Obtain & Edit 
                ||
                (!e.ReadOnly.HasValue && m_pProvider.IsOutToMe(e.OdmaID)) // snapshots -  if opened file is checked out to current user
                )
              sLocalLinkPath = OpenDocumentReadWriteWithRetry(e.OdmaID, ref bIsReadOnly, true, ref bCancelled, true);
            else
              m_pProvider.OpenDocumentReadonly(e.OdmaID, false);

            if (!bCancelled)
              m_pProvider.CloseDocument(m_pProvider.ODMAIDToLocalPath(e.OdmaID));

            m_pProvider.Logout("");
            return;
          }
        }
        // Records a session, so later Logout calls really log out and Login does not try again.
        m_loginWasPerformed= true;

        // Sets the registered read-only flag: the explicit flag when one is present, otherwise
        // read-only unless the document is checked out to the current user.
        if (e.ReadOnly.HasValue)
        {
          bIsReadOnly = (bool)e.ReadOnly;
        }
        else// in snapshots we must determine IsReadOnly using IsOutToMe function
        {
          bIsReadOnly = !m_pProvider.IsOutToMe(e.OdmaID);
        }
        
        // An ODMAID that the provider cannot resolve to a local path ends the request without any
        // message.
        sLocalLinkPath = m_pProvider.ODMAIDToLocalPath(e.OdmaID);
        if (string.IsNullOrEmpty(sLocalLinkPath))
          return;

        // The type comes from the lower-cased extension, so for example ".RVT" gives Project.
        // Unrecognised extensions are registered as Unknown.
        DsDocument oDoc = CreateDSDocument(GetTypeByExtension(Path.GetExtension(sLocalLinkPath).ToLower()));

        oDoc.WorkDirFilePath = sLocalLinkPath;
        oDoc.DocumentODMAID = e.OdmaID;
        oDoc.IsReadOnly = bIsReadOnly;
        oDoc.IsRemote = true;
        OpenDocFromPWEvent(this, oDoc);
      }// using logger
    }

    public IWin32Window AppWindow
    {
      get{ return m_AppWindow;}
      set{ m_AppWindow=value;}
    }

    public CultureInfo PWCulture
    {
      get { return m_cultureInfo; }
    }

    /// <summary>
    /// Asks the provider only while the cache is empty. An empty provider answer is not cached, so
    /// it is requested again on the next read.
    /// </summary>
    public string PWCultureCode
    {
      get
      {
        if (string.IsNullOrEmpty(m_cultureCode))
        {
          m_cultureCode = m_pProvider.CurrentWinCultureCode;
        }
        return m_cultureCode;
      }
    }
    /// <summary>
    /// Inverse view of the provider's DMSOFF flag: writing true clears DMSOFF, and reading returns
    /// true when DMSOFF is false.
    /// </summary>
    public bool IntegrationEnabled
    {
      get{return !(m_pProvider.DMSOFF);}
      set{m_pProvider.DMSOFF = !value;}
    }

    public bool GeneralDMSOFF
    {
      get { return m_pProvider.GeneralDMSOFF; }
    }

    public int DocumentCount
    {
      get { return m_htDocuments.Count; }
    }

    /// <summary>
    /// Unregisters a document by DocID without touching the server. A document that is not yet
    /// Disposed is still removed, with a logged warning. Unknown IDs are ignored.
    /// </summary>
    public void DeleteDocument(DsDocument oDoc)
    {
      if (!oDoc.Disposed)
        Logger.WriteWarning("Not disposed document removed from storage");

      if (m_htDocuments.Contains(oDoc.DocID))
        m_htDocuments.Remove(oDoc.DocID);
    }

    /// <summary>
    /// Deletes a registered document and its permission documents from the server, then unregisters
    /// it. Each permission document is handled first by recursion, and the list is cleared
    /// afterwards. The method does nothing for documents that are not in the table, so a permission
    /// document that is not registered is skipped.
    /// </summary>
    public void DeleteDocumentFromServer(DsDocument oDoc)
    {
      using (Logger oLogger = new Logger())
      {
        if (m_htDocuments.Contains(oDoc.DocID))
        {
          foreach (DsDocument permDoc in oDoc.PermissionDocs)
            DeleteDocumentFromServer(permDoc);
          oDoc.PermissionDocs.Clear();

          oDoc.DeleteFromServer();

          m_htDocuments.Remove(oDoc.DocID);
        }
      }
    }
    /// <summary>
    /// Closes the first document bound to the given handle. Because CreateDSDocument sets AppID to
    /// zero, IntPtr.Zero matches any document whose AppID has not been assigned yet.
    /// </summary>
    public void CloseDocument(System.IntPtr oAppID)
    {
      DsDocument oDoc = GetDocumentByAppID(oAppID);
      if (oDoc != null)
        oDoc.Close();
    }

    /// <summary>
    /// Case-insensitive prefix test against MappedDriveLetter; for example "p:\x.rvt" matches "P:".
    /// If the letter resolves to empty, every path matches.
    /// </summary>
    public bool IsPathStartsWithMapppedDrive(string sPath)
    {
      return sPath.ToLower().StartsWith(MappedDriveLetter.ToLower());
    }
    public bool IsDocumentExists(string sLocalPath)
    {
      return m_pProvider.IsDocumentExists(sLocalPath);
    }

    /// <summary>
    /// Takes the letter from a data-source attribute keyed by PWRevitConst.PWRevitGUID and falls
    /// back to Configuration.MappedDriveLetter when the server has none. A non-empty result is
    /// cached until Initialize or Uninitialize clears it. An empty result makes the next read
    /// repeat both lookups.
    /// </summary>
    private string MappedDriveLetter
    {
      get
      {
        if (m_sMappedDriveLetter == "")
        {
          m_sMappedDriveLetter = m_pProvider.GetDataSourceStringAttribute(PWRevitConst.PWRevitGUID, 1);
        }

        if (m_sMappedDriveLetter == "")
        {
          Logger.WriteTrace("Mapping letter is not specified in database");
          m_sMappedDriveLetter = Configuration.MappedDriveLetter;
          Logger.WriteTrace("Using mapping letter:" + m_sMappedDriveLetter);
        }

        return m_sMappedDriveLetter;
      }
    }
    /// <summary>
    /// The provider's working directory, cached once it returns a non-empty value. MapWorkDir and
    /// InitWorkDirMapping treat an empty value as failure.
    /// </summary>
    public string WorkingDirectory
    {
      get
      {
        if (m_sWorkDirPath == "")
        {
          // Get the working directory path 
          string sWorkDir = "";
          sWorkDir = m_pProvider.GetWorkingDirectory();
          if (sWorkDir != "")
            m_sWorkDirPath = sWorkDir;
        }
        return m_sWorkDirPath;
      }
    }


    /// <summary>
    /// Creates the singleton lazily. The constructor traps its own failures, so a failed setup
    /// still produces an instance. Anything that escapes is swallowed here, null is returned, and
    /// the next read tries again.
    /// </summary>
    public static DocStorage Instance
    {
      get
      {
        try
        {
          if (m_oInstance == null)
            m_oInstance = new DocStorage();
        }
        catch (System.Exception)
        {
        }
        return m_oInstance;
      }
    }

    /// <summary>
    /// Ends the session's documents. Writable remote documents are checked in, permission documents
    /// are skipped, and central files are waited on until they report Disposed. Read-only and local
    /// documents are simply dropped. The loop walks a snapshot of the values, so documents may
    /// leave the table meanwhile, and the table is cleared at the end even after check-in failures.
    /// </summary>
    public void CloseAll()
    {
      using (Logger oLogger = new Logger())
      {
        foreach (DsDocument oDoc in new ArrayList(m_htDocuments.Values))
        {
          if (!oDoc.IsReadOnly && oDoc.IsRemote)
          {
            if (oDoc.DocType == DocType.Permission)
              continue;
            ErrStatus eStatus;
            if (oDoc.DocType == DocType.CentralFile)
            {
              //need to ensure all dependents are closed at this point
              while (!oDoc.Disposed)
              {
                // Joining the current thread with a timeout acts as a 500 ms sleep. The loop exits
                // only when the central file becomes Disposed, so this call blocks until then.
                System.Threading.Thread.CurrentThread.Join(500);
              }
            }
            else
            {
              // A failed check-in shows the application path in a message box and moves on to the
              // next document. That document is still dropped when the table is cleared below.
              eStatus = oDoc.CheckIn(false, false, true, false);
              if (ErrStatus.OK != eStatus)
              {
                System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow, string.Format(LocalizedStrings.CheckinError, oDoc.AppFilePath),
                              LocalizedStrings.GeneralDlgTitle);

                continue;
              }
            }
          }//if (!oDoc.IsReadOnly && oDoc.IsRemote)
        }

        // Finally, clean up our internal list of documents
        m_htDocuments.Clear ();
      }
    }

    /// <summary>
    /// Logs out only if this storage recorded a login; otherwise it reports success without calling
    /// the provider. The session flags are left unchanged either way.
    /// </summary>
    public bool Logout()
    {
      using (Logger oLogger = new Logger())
      {
        if (m_loginWasPerformed)
        {
          return m_pProvider.Logout("");
        }
        else
          return true;
      }
    }


    /// <summary>
    /// Converts a working-directory path into the path seen through the mapped drive, by replacing
    /// the WorkingDirectory prefix with the drive letter. The prefix is removed by length only, so
    /// the input must start with WorkingDirectory. Empty input gives empty output.
    /// </summary>
    public string GetAppPath(string sWorkDirPath, DocType doctype)
    {
      string sAppFilePath = "";
      if (sWorkDirPath == "")
        return sAppFilePath;

      switch (doctype)
      {
        // Permission files sit in a backup folder on the drive side. With WorkingDirectory "C:\WD"
        // and letter "P:", "C:\WD\dms00001\Model_Perm.dat" becomes
        // "P:\dms00001\Model_backup\Perm.dat". The text up to the last underscore plus "backup"
        // forms the folder, and the rest forms the file name. Without an underscore the folder is
        // just "backup".
        case DocType.Permission:
          sAppFilePath = MappedDriveLetter + sWorkDirPath.Remove(0, WorkingDirectory.Length);

          string sFileName = Path.GetFileName(sAppFilePath);
          string sFolderName = sFileName.Substring(0, sFileName.LastIndexOf("_") + 1) + "backup\\";
          sFileName = sFileName.Substring(sFileName.LastIndexOf("_") + 1, sFileName.Length - sFileName.LastIndexOf("_") - 1);

          sAppFilePath = Path.GetDirectoryName(sAppFilePath) + "\\" + sFolderName + sFileName;
          break;
        default:
          sAppFilePath = MappedDriveLetter + sWorkDirPath.Remove(0, WorkingDirectory.Length);
          break;
      }
      return sAppFilePath;
    }
    /// <summary>
    /// Inverse of GetAppPath: the drive-letter prefix is replaced by WorkingDirectory, removed by
    /// length, so the input must start with the mapped letter.
    /// </summary>
    public string GetWorkDirPath(string sAppPath, DocType doctype)
    {
      string sWorkPath = "";
      if (sAppPath == "")
        return sWorkPath;

      switch (doctype)
      {
        // Folds the backup folder back into the file name. "P:\dms00001\Model_backup\Perm.dat"
        // becomes "C:\WD\dms00001\Model_Perm.dat", keeping the folder text up to and including the
        // underscore before "backup". If the folder has no "_backup", only the bare file name
        // remains.
        case DocType.Permission:
          sWorkPath = WorkingDirectory + sAppPath.Remove(0, MappedDriveLetter.Length);

          String sFolderName = Path.GetDirectoryName(sWorkPath);
          sWorkPath = sFolderName.Substring(0, sFolderName.LastIndexOf("_backup") + 1) + Path.GetFileName(sWorkPath);
          break;
        default:
          sWorkPath = WorkingDirectory + sAppPath.Remove(0, MappedDriveLetter.Length);
          break;
      }

      return sWorkPath;
    }


    /// <summary>
    /// Adds or removes the MappedDriveLetter alias for WorkingDirectory and reports success. Before
    /// adding, an existing definition is read. One that already points at WorkingDirectory counts
    /// as success, and one that points elsewhere counts as failure without being replaced. The
    /// method fails at once when the working directory is unknown.
    /// </summary>
    private bool MapWorkDir(bool bMap)
    {
      using (Logger oLogger = new Logger())
      {
        if (WorkingDirectory == "")
          return false;

        uint uiMapFlags;

        if (bMap)
          uiMapFlags = DDD_ADD_DEFINITION;
        else
          uiMapFlags = DDD_REMOVE_DEFINITION;

        if (bMap)
        {
          StringBuilder sbMappedTarget = new System.Text.StringBuilder(255);
          if (0 != QueryDosDevice(MappedDriveLetter, sbMappedTarget, 255))
          {
            string sMappedTarget = sbMappedTarget.ToString().ToUpper();

            if (sMappedTarget != "" && sbMappedTarget.Length > 4)
            {
              //example of sMappedTarget: '\??\C:\PWDATAENG\english'

              // strip '\??'
              sMappedTarget = sMappedTarget.Substring(4);

              if (!sMappedTarget.EndsWith(@"\"))
                sMappedTarget += @"\";

              // Both sides are upper-cased with a trailing backslash and forward slashes turned
              // into backslashes. So the target "\??\C:\Data" and the working directory "c:/data"
              // both become "C:\DATA\" and compare equal.
              string sTargetDir = WorkingDirectory.ToUpper().Replace(@"/", @"\");
              if (!sTargetDir.EndsWith(@"\"))
                sTargetDir += @"\";

              // disk is mapped to WorkingDinrectory
              if (sMappedTarget == sTargetDir)
                return true;

              // disk is mapped to other directory
              return false;
            }
          }
        }
        // A new definition targets WorkingDirectory plus a backslash, and removal passes a null
        // target. The Win32 result is returned as it is.
        return DefineDosDevice(uiMapFlags, MappedDriveLetter, bMap ? WorkingDirectory + @"\" : null);
      }
    }
    /// <summary>
    /// The only place documents are registered. Each new DsDocument gets the next DocID and a zero
    /// AppID, and its workshared notifications are routed to this storage's events. The key is the
    /// boxed long that GetDocumentByID looks up.
    /// </summary>
    public DsDocument CreateDSDocument(DocType doctype)
    {
      DsDocument oDoc = new DsDocument(m_pProvider, doctype);
      oDoc.DocID = ++m_lDocCounter;
      oDoc.AppID = IntPtr.Zero;

      oDoc.WorksharedFileChanged += new DsDocument.WorksharedFileChangedEventHandler(Document_WorksharedFileChanged);
      oDoc.WorksharedFileLocked += new DsDocument.WorksharedFileLockedEventHandler(Document_WorksharedFileLocked);

      m_htDocuments.Add(oDoc.DocID, oDoc);

      return oDoc;
    }
    /// <summary>
    /// Forwarded only when someone has subscribed. The local copy passed along is the LocalCopy
    /// whose central file is the changed document or lists it as a permission document.
    /// </summary>
    private void Document_WorksharedFileChanged(DsDocument oChangedDoc)
    {
      if (WorksharedFileChanged != null)
        WorksharedFileChanged(oChangedDoc, GetLocalCopyDoc(oChangedDoc));
    }

    private void Document_WorksharedFileLocked(DsDocument oChangedDoc, bool bIsLocked)
    {
      if (WorksharedFileLocked != null)
        WorksharedFileLocked(oChangedDoc, GetLocalCopyDoc(oChangedDoc), bIsLocked);
    }


    /// <summary>
    /// Creates a server document from a working-directory file and registers it as new, writable
    /// and remote. It needs a session and may trigger a login. Option 0 is passed for permission
    /// documents and -1 for all others. Only Permission and RevitType produce a DsDocument; any
    /// other type, or an empty ODMAID, gives null.
    /// </summary>
    public DsDocument CreateDocument(string sWorkDirPath, DocType doctype)
    {
        using (Logger oLogger = new Logger())
        {
            if (!IsConnected())
                return null;

            DsDocument oDoc = null;

            int iOption = -1;
            if (DocType.Permission == doctype)
            {
                iOption = 0;
            }

            string sWorkdirODMAID = m_pProvider.CreateDocument(sWorkDirPath, iOption);
            if (sWorkdirODMAID != "")
            {
                Logger.WriteTrace("Document from: " + sWorkDirPath + " is created as " + sWorkdirODMAID);

                switch (doctype)
                {
                    case DocType.Permission:
                    case DocType.RevitType:
                        oDoc = CreateDSDocument(doctype);
                        oDoc.IsNew = true;
                        oDoc.IsReadOnly = false;
                        oDoc.IsRemote = true;
                        oDoc.DocumentODMAID = sWorkdirODMAID;
                        oDoc.WorkDirFilePath = sWorkDirPath;
                        break;
                }
            }

            return oDoc;
        }
    }

    /// <summary>
    /// Case-insensitive match on AppFilePath. The first hit in Hashtable order is returned, or null
    /// when there is none.
    /// </summary>
    public DsDocument GetDocumentByAppPath(string sAppFilePath)
    {
      foreach (DsDocument oDoc in m_htDocuments.Values)
      {
        if (oDoc.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
          return (DsDocument)oDoc;
      }
      return null;
    }
    /// <summary>
    /// True if a document that is open in the application has this path. It is also true if a local
    /// copy open in the application belongs to a central file with this path.
    /// </summary>
    public bool IsDocumentOpenedInApp(string sAppFilePath)
    {
      foreach (DsDocument oDoc in m_htDocuments.Values)
      {
        if(oDoc.IsOpenInRevit)
        {
          if (oDoc.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
            return true;
          else if (DocType.LocalCopy == oDoc.DocType && 
                   null != oDoc.CentralFile && 
                   oDoc.CentralFile.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
            return true;
        }
      }
      return false;
    }
    internal DsDocument GetDocumentByWorkDir(string sWorkDirFilePath)
    {
      foreach (DsDocument oDoc in m_htDocuments.Values)
      {
        if (oDoc.WorkDirFilePath.ToUpper() == sWorkDirFilePath.ToUpper())
          return (DsDocument)oDoc;
      }
      return null;
    }

    /// <summary>
    /// Direct key lookup. The argument is a long, so it compares equal to the boxed long keys added
    /// by CreateDSDocument.
    /// </summary>
    public DsDocument GetDocumentByID(long lDocID)
    {
      if (m_htDocuments.Contains(lDocID))
        return (DsDocument)this.m_htDocuments[lDocID];

      return null;
    }

    public DsDocument GetDocumentByAppID(System.IntPtr oAppID)
    {
      foreach (DsDocument oDoc in m_htDocuments.Values)
      {
        if (oDoc.AppID == oAppID)
          return (DsDocument)oDoc;
      }
      return null;
    }

    /// <summary>
    /// Exact, case-sensitive ODMAID comparison, unlike the path lookups above.
    /// </summary>
    internal DsDocument GetDocumentByODMAID (string ODMAID)
    {
      foreach (DsDocument oDoc in m_htDocuments.Values)
      {
        if (oDoc.DocumentODMAID == ODMAID)
          return (DsDocument) oDoc;
      }
      return null;
    }

    public void UpdatePollingIntevalsForAllDocuments()
    {
      foreach (DsDocument oDoc in m_htDocuments.Values)
      {
        oDoc.UpdatePollingIntervals();
      }
    }

    /// <summary>
    /// Resolves the working-directory path to an ODMAID and asks the provider for a read-only copy.
    /// The out values are filled as far as the steps get. The result is false if either the ODMAID
    /// or the local path comes back empty.
    /// </summary>
    public bool OpenDocumentReadOnly(string sWorkDirFilePath, ref string sLocalPath, ref string sDocumentODMAID, bool bIsPermissionFile)
    {
      using (Logger oLogger = new Logger())
      {
        sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
        if (sDocumentODMAID == "")
          return false;

        sLocalPath = m_pProvider.OpenDocumentReadonly(sDocumentODMAID, bIsPermissionFile);
        if (sLocalPath != "")
          return true;

        return false;
      }
    }

    /// <summary>
    /// Like OpenDocumentReadOnly, but opens for writing. bIsReadOnly starts false, and the provider
    /// can set it true when only read access was granted, while bCancelled reports a user cancel.
    /// It returns true whenever a local path came back, even a read-only one.
    /// </summary>
    internal bool OpenDocumentReadWrite(string sWorkDirFilePath, ref string sLocalPath, ref string sDocumentODMAID, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled)
    {
      using (Logger oLogger = new Logger())
      {
        bIsReadOnly = false;
        sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
        if (sDocumentODMAID == "")
          return false;

        sLocalPath = m_pProvider.OpenDocumentReadWrite(sDocumentODMAID, ref bIsReadOnly, bSilent, ref bCancelled, false);

        if (sLocalPath != "")
          return true;

        return false;
      }
    }

    /// <summary>
    /// Recognises paths inside a working-directory document folder. The folder must be dms plus
    /// five digits, or d plus seven digits, optionally followed by ver plus five digits, and then a
    /// single file name. "C:\x\d1234567\ver00002\a.rvt" matches; "C:\x\dms1234\a.rvt" does not.
    /// </summary>
    public bool IsPathPointsToWorkDir(string sFilePath)
    {
      //C:\PWDATAENG\english
      // <svePath>\dmsXXXXX
      // <svePath>\dmsXXXXX\verYYYYY
      // <svePath>\dXXXXXXX
      // <svePath>\dXXXXXXX\verYYYYY
      string pattern = @"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$";
      Regex regex = new Regex(pattern, RegexOptions.IgnoreCase);

      if(!regex.IsMatch(sFilePath))
        return false;

      return true;
    }
    /// <summary>
    /// Classifies a file path. A path whose URI has an authority, such as a UNC path, gives
    /// OpenFromDisk, and a relative path makes the Uri constructor throw. For a path on a listed
    /// drive: if no letter is cached yet, the path must look like a working-directory path and the
    /// drive must be a DOS alias whose target starts with "\??\"; if a letter is cached, the drive
    /// must equal it. Paths on no listed drive, and paths on drives that are not aliases, end with
    /// OK.
    /// </summary>
    public ErrStatus IsPWFile(string sFilePath)
    {
      //Is there authority ( \\<authority>\<path>\<file>.<ext> )
      Uri uriFilePath = new Uri(sFilePath);
      if (!string.IsNullOrEmpty(uriFilePath.Authority))
        return ErrStatus.OpenFromDisk;

       string sDriveLetter = "";
      //examine all available drives 
      foreach (DriveInfo driveInfo in DriveInfo.GetDrives())
      {
        // DriveInfo.Name looks like "C:\". Dropping the last character gives "C:", the same form
        // as the mapped letter.
        sDriveLetter = driveInfo.Name.ToUpper();
        sDriveLetter = sDriveLetter.Remove(sDriveLetter.Length - 1);

        if (sFilePath.ToUpper().StartsWith(sDriveLetter))
        {
          // if we can't get mapping disk from server, produce search through
          // available drives
          if (m_sMappedDriveLetter == "")
          {
            //not enough information to check if the path points to mapped PW drive
            if (!IsPathPointsToWorkDir(sFilePath))
              return ErrStatus.OpenFromDisk;

            StringBuilder sbMappedTarget = new System.Text.StringBuilder(255);
            if (0 == QueryDosDevice(sDriveLetter, sbMappedTarget, 255) ||
                !sbMappedTarget.ToString().StartsWith(@"\??\")) 
              continue;

            return ErrStatus.OK;
          }
          // if mapping is already established - check that mapping letters are same
          if (m_sMappedDriveLetter != sDriveLetter)
            return ErrStatus.OpenFromDisk; 

          return ErrStatus.OK;
        }
      }
      return ErrStatus.OK;
    }
    /// <summary>
    /// Turns an application path into a registered remote document opened from the server. The path
    /// must be a local path under the mapped letter. UNC paths, other drives, an uncached letter
    /// and paths not under "letter\" all give OpenFromDisk. The path is then converted with
    /// GetWorkDirPath, opened read-only or for writing, and registered. A write open that got only
    /// read access fails when bSilent is set.
    /// </summary>
    public ErrStatus PrepareFileForOpening(string sFilePath,
                                            DocType docType,
                                            ref DsDocument oDoc,
                                            bool bSilent,
                                            bool bAsReadOnly,
                                            bool bCheckoutRequired)
    {
      using (Logger oLogger = new Logger())
      {
        //Validate incoming file-path
        Uri uriFilePath = new Uri(sFilePath);
        if (!string.IsNullOrEmpty(uriFilePath.Authority))
          return ErrStatus.OpenFromDisk;

        string sDriveLetter = "";
        //examine all available drives 
        foreach (DriveInfo driveInfo in DriveInfo.GetDrives())
        {
          sDriveLetter = driveInfo.Name.ToUpper();
          sDriveLetter = sDriveLetter.Remove(sDriveLetter.Length - 1);
          if (sFilePath.ToUpper().StartsWith(sDriveLetter))
          {
            // if we can't get mapping disk from server, produce search through
            // available drives
            if (m_sMappedDriveLetter == "")
            {
              //not enough information to check if the path points to mapped PW drive
              if (!IsPathPointsToWorkDir(sFilePath))
                return ErrStatus.OpenFromDisk;

              StringBuilder sbMappedTarget = new System.Text.StringBuilder(255);
              if (0 == QueryDosDevice(sDriveLetter, sbMappedTarget, 255) ||
                  !sbMappedTarget.ToString().StartsWith(@"\??\") ||
                  IsConnected())
                continue;

              // if there are no connection with integration services, but drive is mapped to some directory
              // then do not block its opening - perhaps CF is available on another PC
              return ErrStatus.OpenFromDisk;
            }
            else
            // if mapping is already established - check that mapping letters are same
            {
              if (m_sMappedDriveLetter != sDriveLetter)
                return ErrStatus.OpenFromDisk;
            }
          }
        }

        // The field, not the property, is tested here. So a letter that was never resolved through
        // MappedDriveLetter in this session sends the file to be opened from disk, whatever the
        // drive checks above found.
        if (string.IsNullOrEmpty(m_sMappedDriveLetter))
          return ErrStatus.OpenFromDisk;

        // This uses the property. With letter "P:", "p:\dms00001\a.rvt" passes but "P:a.rvt" does
        // not.
        if (!sFilePath.ToUpper().StartsWith(this.MappedDriveLetter + @"\"))
          return ErrStatus.OpenFromDisk;

        //Create work directory path from application path
        string sWorkDirFilePath = GetWorkDirPath(sFilePath, docType);
        string sLocalPath = "";
        string sDocumentODMAID = "";
        bool bIsReadOnly = bAsReadOnly;
        bool bCancelled = false;

        if (sWorkDirFilePath == "")
          return ErrStatus.Fail;

        bool bOperationPerformed = false;

        if (bAsReadOnly)
        {
          bOperationPerformed = OpenDocumentReadOnly(sWorkDirFilePath, ref sLocalPath, ref sDocumentODMAID, false);
        }
        else
        {
          bOperationPerformed = OpenDocumentReadWrite(sWorkDirFilePath, ref sLocalPath, ref sDocumentODMAID, ref bIsReadOnly, bSilent, ref bCancelled);
          if (!bOperationPerformed)
          {
            if (bCancelled)
              return ErrStatus.Cancel;
          }
        }

        if (!bOperationPerformed)
        {
          if (bCancelled)
            return ErrStatus.Cancel;

          return ErrStatus.Fail;
        }

        // A silent write request that was granted only read access counts as a failure.
        // Interactive or explicitly read-only requests keep the read-only document.
        if (bIsReadOnly)
        {
          // not expected to be availabale for end user.
          if (bSilent && !bAsReadOnly)
          {
            return ErrStatus.Fail;
          }
        }
        // The registered document stores the provider's local path and takes its ODMAID from that
        // path again.
        oDoc = CreateDSDocument(docType);
        oDoc.WorkDirFilePath = sLocalPath;
        oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sLocalPath);
        oDoc.IsReadOnly = bIsReadOnly;
        oDoc.IsRemote = true;

        return ErrStatus.OK;

      }//using logger
    }
    /// <summary>
    /// Opens a central file for writing without prompts, then sets up its permission documents and
    /// starts polling. A failure to set up the permission documents turns an OK result into Fail.
    /// </summary>
    public ErrStatus PrepareCentralFileForOpening(string sCentralFilePath,
                                                  ref DsDocument oCentralDoc,
                                                  bool bCheckoutRequired)
    {
      using (Logger oLogger = new Logger())
      {
        ErrStatus eStatus = PrepareFileForOpening(sCentralFilePath, DocType.CentralFile, ref oCentralDoc, true, false, bCheckoutRequired);
        if (eStatus == ErrStatus.OK)
        {
          if (!oCentralDoc.InitializePermissionDocuments(false))
            return ErrStatus.Fail;

          oCentralDoc.StartPolling(true);
        }
        return eStatus;
      }
    }

    /// <summary>
    /// Establishes the session lazily. While not connected, each call tries Login, which may show
    /// the provider's login UI owned by AppWindow.
    /// </summary>
    public bool IsConnected()
    {
      if (false == m_bIsConnected)
      {
        m_bIsConnected = Login();
      }

      return m_bIsConnected;
    }

    /// <summary>
    /// Logs in at most once per recorded session and then maps the drive. If mapping fails, it logs
    /// out again with a message naming the letter. m_loginWasPerformed mirrors the result, so a
    /// failed attempt is retried on the next IsConnected.
    /// </summary>
    private bool Login()
    {
        using (Logger oLogger = new Logger())
        {
            bool lRes = false;

            if (!m_loginWasPerformed)
            {
                if (m_pProvider.Login(AppWindow.Handle))
                {
                    Logger.WriteTrace("Revit integration logged in to PW");

                    lRes = InitWorkDirMapping();

                    if (!lRes)
                      m_pProvider.Logout(String.Format(LocalizedStrings.DriveMappingFail,
                        MappedDriveLetter));
                }
                m_loginWasPerformed = lRes;
            }
            
            return lRes;
        }
    }

    /// <summary>
    /// Switches the provider's progress bar off and its document cache on, then maps the drive. On
    /// this instance's first mapping attempt, an existing alias is removed first, unless another
    /// process with the tested name is running, so that an old definition does not make MapWorkDir
    /// fail. A failure clears the cached working directory.
    /// </summary>
    private bool InitWorkDirMapping()
    {
      if (WorkingDirectory == "")
        return false;

      m_pProvider.DisableProgressBar();
      m_pProvider.EnableDocumentCache(true);

      if (!m_bDriveMapped)
        UnmapWorkDir();

      if (MapWorkDir(true))
      {
        m_bDriveMapped = true;
        return true;
      }

      m_sWorkDirPath = "";
      return false;
    }

    /// <summary>
    /// Lets the user pick several documents in a provider dialog and registers each one as a
    /// read-only remote Family. Paths come back separated by '|', and empty entries are skipped. A
    /// file whose extension is not in the parsed filters shows a warning and reopens the whole
    /// dialog, discarding the earlier picks. A bad operation gives OpenFromDisk, and an empty
    /// result gives Cancel.
    /// </summary>
    public ErrStatus LoadMultipleFamilyDialog(out List<DsDocument> oDocList, string sDialogTitle, string sFileDialogFilters)
    {
      using (Logger oLogger = new Logger())
      {
        List<string> alAppPaths = new List<string>();
        oDocList = new List<DsDocument>();

        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        List<string> alValidExt = new List<string>(0); // valid file extensions
        string sFilters = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
        if (string.IsNullOrEmpty(sFilters))
          return ErrStatus.OpenFromDisk;

        string sFilePaths = "";
        bool bBadUserOperation;

        do
        {
          sFilePaths = "";
          bBadUserOperation = false;

          alAppPaths.Clear();

          sFilePaths = m_pProvider.SelectAndOpenDocuments(ref bBadUserOperation, sDialogTitle, sFilters);
          if (bBadUserOperation)
            return ErrStatus.OpenFromDisk;
          if (null == sFilePaths || "" == sFilePaths)
            return ErrStatus.Cancel;

          string[] arrFilePaths = sFilePaths.Split(new Char[] { '|' });
          bool bWrongExtensionFound = false;
          foreach(string sFilePath in arrFilePaths)
          {
            if (string.IsNullOrEmpty(sFilePath))
              continue;
            
            string sFileExt = Path.GetExtension(sFilePath).ToLower();
            if (!alValidExt.Contains(Path.GetExtension(sFileExt).ToLower()))
            {
              System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                      LocalizedStrings.WrongFileExtMsg,
                      LocalizedStrings.GeneralDlgTitle,
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
              bWrongExtensionFound = true;
              break;
            }

            // Drops the first two characters, the drive, and puts the mapped letter in front; with
            // "P:", "X:\f\a.rfa" becomes "P:\f\a.rfa".
            alAppPaths.Add(MappedDriveLetter + sFilePath.Substring(2));
          }
          if(bWrongExtensionFound)
            continue;

          break;
        }while(true);

        foreach (string sAppPath in alAppPaths)
        {
          DsDocument oDoc = CreateDSDocument(DocType.Family);
          oDoc.AppFilePath = sAppPath;
          oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(oDoc.WorkDirFilePath);
          oDoc.IsReadOnly = true;
          oDoc.IsRemote = true;

          oDocList.Add(oDoc);
        }
        return ErrStatus.OK;
      }//using logger
    }
    /// <summary>
    /// Builds a one-entry filter for the file's extension from m_htFileExtensions and records that
    /// extension as valid. For example, "a.DWG" gives the DWGExt description followed by
    /// "|*.dwg||". Extensions not in the table give an empty string and add nothing.
    /// </summary>
    private string GetOpenDialogFilterByPath(string sFilePath, ref List<string> alValidExt)
    {
      string sFilter = "";

      string sFileExt = Path.GetExtension(sFilePath).ToLower();

      if (m_htFileExtensions.Contains(sFileExt))
      {
        sFilter = (string)m_htFileExtensions[sFileExt];
        sFilter += "|*" + sFileExt;
        alValidExt.Add(sFileExt);
      }

      if (!string.IsNullOrEmpty(sFilter))
        sFilter += "||";

      return sFilter;
    }


    /// <summary>
    /// Lets the user choose a replacement for an existing link, limited to the link's own
    /// extension. An extension with no table entry returns Cancel. The master path is converted to
    /// its working-directory form so the self-link check can compare like with like.
    /// </summary>
    public ErrStatus SelectLinkToReplace(ref DsDocument oLinkDoc, string sMasterDocPath, string sLinkPathToReplace, string sDocumentToHighlightOdmaId)
    {
      using (Logger oLogger = new Logger())
      {
        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        List<string> alValidExt = new List<string>(0); // valid file extensions        
        string sFilters = GetOpenDialogFilterByPath(sLinkPathToReplace, ref alValidExt);
        if (string.IsNullOrEmpty(sFilters))
          return ErrStatus.Cancel;

        ErrStatus result = SelectReferenceToAttach(GetWorkDirPath(sMasterDocPath, DocType.CADLink),
                                                   ref oLinkDoc, 
                                                   GetTypeByExtension(Path.GetExtension(sLinkPathToReplace).ToLower()),
                                                   false,
                                                   LocalizedStrings.SelectLinkTitle,
                                                   sFilters, sDocumentToHighlightOdmaId, false);
        return result;
      }
    }

    /// <summary>
    /// Extracts one mask from a filter fragment and normalises it to lower-case "*.ext". It takes
    /// the text from the first "*." up to the next ')' or the end. "Project (*.RVT)" gives "*.rvt",
    /// ".rte" gives "*.rte" and "rfa" gives "*.rfa". Empty input gives empty output.
    /// </summary>
    private string GetFileExtensionFromFilterString(string sSourceString)
    {
      string sResult = "";
      int iBegin = 0;
      int iEnd = 0;
      if (!string.IsNullOrEmpty(sSourceString))
      {
        iBegin = sSourceString.IndexOf("*.", iBegin);
        if (iBegin < 0)
          iBegin = 0;
        iEnd = sSourceString.IndexOf(")", iBegin);
        if (iEnd < 0)
          iEnd = sSourceString.Length;

        sResult = sSourceString.Substring(iBegin, iEnd - iBegin);
        sResult = sResult.Trim().ToLower();

        if (!sResult.StartsWith("*."))
        {
          if (sResult.StartsWith("."))
            sResult = "*" + sResult;
          else
            sResult = "*." + sResult;
        }
      }

        return sResult; 
    }

    /// <summary>
    /// Converts the application's filter list into a dialog filter string: entries are separated by
    /// ';' and the masks inside an entry by ','. Each distinct dotted extension is also added to
    /// alValidExt. "Project Files (*.rvt);Family Files (*.rfa)" becomes "Project Files
    /// (*.rvt)|*.rvt|Family Files (*.rfa)|*.rfa||", with .rvt and .rfa collected. "*.*" masks are
    /// dropped, and if no extension is collected the result is empty.
    /// </summary>
    public string ParseOpenFileDialogFilters(string sOriginalFileFilters, ref List<string> alValidExt)
    {
      string sResult = "";

      char[] arSeparators = new char[2] { ',', ';' };
      if (string.IsNullOrEmpty(sOriginalFileFilters))
        return sResult;

      // get token after ';'
      string[] TokenArray = sOriginalFileFilters.Split(new Char[] { ';' });
      foreach (string sFilter in TokenArray)
      {
        if (string.IsNullOrEmpty(sFilter))
          continue;

        string sFileTypeDescription = "";
        string sMaskList = "";

        string[] arrTokenSubString = sFilter.Split(arSeparators);
        List<string> alLocalValidExt = new List<string>(0); // file extensions for current filter
        foreach (string sSubToken in arrTokenSubString)
        {
          string sTokenSubMask = GetFileExtensionFromFilterString(sSubToken);

          if (string.IsNullOrEmpty(sTokenSubMask))
            continue;

          if ("*.*" == sTokenSubMask.ToUpper())
            continue;

          // alValidExt collects across all entries, on top of anything the caller passed in.
          // alLocalValidExt only stops one mask from being repeated within a single entry.
          if (!alValidExt.Contains(sTokenSubMask.Substring(1)))
            alValidExt.Add(sTokenSubMask.Substring(1));

          // Revit supports this wrong form '*.rvt);(*.rvt'
          // so we skip supplementary element 
          if (alLocalValidExt.Contains(sTokenSubMask.Substring(1)))
            continue;

          alLocalValidExt.Add(sTokenSubMask.Substring(1));

          sFileTypeDescription += sSubToken + ",";
          sMaskList += sTokenSubMask + ";";
        }
        if (!string.IsNullOrEmpty(sFileTypeDescription))
        {
          // The trailing comma is removed, and a closing parenthesis is added if splitting lost
          // it. The Substring after the next line trims the trailing ';' of the mask list.
          sFileTypeDescription = sFileTypeDescription.Substring(0, sFileTypeDescription.Length - 1);
          if (!sFileTypeDescription.Trim().EndsWith(")"))
            sFileTypeDescription += ")";
          sResult += sFileTypeDescription + @"|" + sMaskList;
          sResult = sResult.Substring(0, sResult.Length - 1);
          sResult += "|";
        }
      }

      // The final extra '|' produces the double-bar ending that every filter string here uses.
      if (!string.IsNullOrEmpty(sResult))
        sResult += "|";

      if (alValidExt.Count == 0)
        sResult = "";

      return sResult;
    }

    /// <summary>
    /// Runs the provider's open dialog, or its copy-out dialog when read-only, until a file with an
    /// allowed extension is chosen, then registers it. The closed-application flag shows an error
    /// and retries. A wrong extension closes the picked document and retries. On the write path the
    /// provider can change bReadOnly, and the registered document takes the final value.
    /// </summary>
    public ErrStatus OpenFileDialog(ref DsDocument oDoc, bool bReadOnly, string sDialogTitle,string sFileDialogFilters)
    {
      using (Logger oLogger = new Logger())
      {
        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        List<string> alValidExt = new List<string>(0); // valid file extensions        
        string sFilter = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
        if (string.IsNullOrEmpty(sFilter))
          return ErrStatus.OpenFromDisk;

        string sFileODMAID = "";
        bool bBadUserOperation;
        bool bShowMessageAboutClosedRevit;
        bool bSuccess;
        do
        {
          sFileODMAID = "";
          bBadUserOperation = false;
          bShowMessageAboutClosedRevit = false;
          bSuccess = false;

          if (bReadOnly)
            bSuccess = m_pProvider.CopyOutFileDialog(ref sFileODMAID, ref bBadUserOperation, sDialogTitle, sFilter);
          else
            bSuccess = m_pProvider.OpenDocumentDialog(ref sFileODMAID,
                            ref bReadOnly,
                            ref bBadUserOperation,
                            sDialogTitle, sFilter,
                            ref bShowMessageAboutClosedRevit);

          if (bShowMessageAboutClosedRevit)
          {
            string sMessage = bReadOnly == true ? LocalizedStrings.CannotOpenSelectedDocument
                                                : LocalizedStrings.CannotCheckOutSelectedDocument;
            System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                                                  sMessage,
                                                  LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, 
                                                  MessageBoxIcon.Error);
            continue;
          }

          // Dialog failure is checked first: Cancel comes before the bad-operation flag, which
          // gives OpenFromDisk only after a successful dialog.
          if (!bSuccess)
            return ErrStatus.Cancel;

          if (bBadUserOperation)
            return ErrStatus.OpenFromDisk;

          // The lower-cased extension must be one collected by ParseOpenFileDialogFilters,
          // including its dot.
          string sFileExt = Path.GetExtension(sFileODMAID).ToLower();
          if (alValidExt.Contains(sFileExt))
            break;

          System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                  LocalizedStrings.WrongFileExtMsg,
                  LocalizedStrings.GeneralDlgTitle,
                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

          m_pProvider.CloseDocument(sFileODMAID);
        }while(true);

        oDoc = CreateDSDocument(GetTypeByExtension(Path.GetExtension(sFileODMAID).ToLower()));
        oDoc.WorkDirFilePath = sFileODMAID;
        oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sFileODMAID);
        oDoc.IsReadOnly = bReadOnly;
        oDoc.IsRemote = true;

        return ErrStatus.OK;
      }//using logger
    }

    // Opens document selection dialog
    public ErrStatus SelectFileByTypeDialog(ref DsDocument oDoc, DocType doctype, string sDlgTitle)
    {
      // Shows the copy-out dialog with a fixed filter for the requested type and accepts only
      // extensions listed by GetExtensionsByType. Types without a case below pass a null filter.
      // The chosen document is always registered read-only.
      using (Logger oLogger = new Logger())
      {
        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        // The validation list and the filter are separate. For example, Image accepts .gif through
        // this list although its filter offers no *.gif mask.
        ArrayList alValidExt = GetExtensionsByType(doctype);
        string sFilter = null;
        switch (doctype)
        {
          case DocType.ProjTemplate:
            sFilter = LocalizedStrings.TemplateDescr + @"|*.rte||";
            break;
          case DocType.FamilyTemplate:
            sFilter = LocalizedStrings.FamilyTemplateDescr + @"|*.rft||";
            break;
          case DocType.Project:
            sFilter = LocalizedStrings.ProjectDescr + @"|*.rvt||";
            break;

          case DocType.Image:
            sFilter = LocalizedStrings.AllimagesExt + @"|*.bmp;*.jpg;*.jpeg;*.png;*.tif|" +
                      LocalizedStrings.BitmapFilesExt + @"|*.bmp|" +
                      LocalizedStrings.JPEGFilesExt + @"|*.jpg;*.jpeg|" +
                      LocalizedStrings.PDFExt + @"|*.pdf|" +
                      LocalizedStrings.PNGExt + @"|*.png|" +
                      LocalizedStrings.TIFFExt + @"|*.tif||";
            break;
          case DocType.PDF:
            sFilter = LocalizedStrings.PDFExt + @"|*.pdf|" +
                      LocalizedStrings.BitmapFilesExt + @"|*.bmp|" +
                      LocalizedStrings.JPEGFilesExt + @"|*.jpg;*.jpeg|" +
                      LocalizedStrings.PNGExt + @"|*.png|" +
                      LocalizedStrings.TIFFExt + @"|*.tif|" +
                      LocalizedStrings.AllimagesExt + @"|*.bmp;*.jpg;*.jpeg;*.png;*.tif||";
            break;
          case DocType.DGNSeed:
            if (alValidExt.Contains(".dgn"))
              sFilter = LocalizedStrings.DGNExt + @"|*.dgn||";
            break;

          case DocType.ExportLayers:
            sFilter = LocalizedStrings.ExportLayersDescr + @"|*.txt||";
            break;
          case DocType.TextFile:
            sFilter = LocalizedStrings.TextFilesDescr + @"|*.txt||";
            break;
          case DocType.LinetypesFile:
            sFilter = LocalizedStrings.LinetypesFilesDescr + @"|*.lin||";
            break;
          case DocType.PatternsFile:
            sFilter = LocalizedStrings.PatternsFilesDescr + @"|*.pat||";
            break;
          case DocType.LibraryFile:
            sFilter = LocalizedStrings.LibraryFilesDescr + @"|*.adstlib||";
            break;

          case DocType.ImportView2D:
            sFilter = LocalizedStrings.AllImportView2DDescr + @"|*.rvt;*.adsk|" +
                      LocalizedStrings.ProjectDescr + @"|*.rvt|" +
                      LocalizedStrings.AutodeskExForDescr + @"|*.adsk||";
            break;

          case DocType.GbXML:
            sFilter = LocalizedStrings.XMLFilesDescr + @"|*.xml||";
            break;
          case DocType.BuildingComp:
            sFilter = LocalizedStrings.AutodeskExForDescr + @"|*.adsk||";
            break;
          case DocType.IFC:
            sFilter = LocalizedStrings.IFCDescr + @"|*.ifc||";
            break;
          case DocType.ImportIFC:
            sFilter = LocalizedStrings.ImportIFCDescr + @"|*.txt||";
            break;
        }

        string sFileODMAID = "";
        bool bBadUserOperation;

        do
        {
          sFileODMAID = "";
          bBadUserOperation = false;

          // A false dialog result means Cancel. A bad-operation flag after a successful dialog
          // means open from disk.
          if (!m_pProvider.CopyOutFileDialog(ref sFileODMAID, ref bBadUserOperation, sDlgTitle, sFilter))
            return ErrStatus.Cancel;

          if (bBadUserOperation)
            return ErrStatus.OpenFromDisk;

          string sFileExt = Path.GetExtension(sFileODMAID).ToLower();
          if (alValidExt.Contains(sFileExt))
            break;

          System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                  LocalizedStrings.WrongFileExtMsg,
                  LocalizedStrings.GeneralDlgTitle,
                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

          m_pProvider.CloseDocument(sFileODMAID);
        } while (true);

        oDoc = CreateDSDocument(doctype);
        oDoc.WorkDirFilePath = sFileODMAID;
        oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sFileODMAID);
        oDoc.IsReadOnly = true;
        oDoc.IsRemote = true;

        return ErrStatus.OK;
      }//using logger
    }

    /// <summary>
    /// Lets the user pick a server document to link or import, showing the dialog again after a
    /// rejected pick. For non-imports, a pick equal to the master path (case-insensitive) is
    /// refused as a self-link. A pick whose extension is not in the parsed filters gets a message
    /// chosen by import, decal or link. Any dialog result other than ProcessInApplication is cast
    /// straight to ErrStatus, so the two enums must share those values.
    /// </summary>
    public ErrStatus SelectReferenceToAttach(string sMasterWorkDirPath, 
                                             ref DsDocument oDoc, 
                                             DocType doctype,
                                             bool bIsImport,
                                             string sDialogTitle,
                                             string sFileDialogFilters,
                                             string sDocumentToHighlightOdmaId,
                                             bool bEnableOpenFromDisk)
    {
      using (Logger oLogger = new Logger())
      {
        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        PWIntegratorNet.FileDialogResult result = FileDialogResult.ProcessInApplication;
               
        List<string> alValidExt = new List<string>(0); // valid file extensions        
        string sFilters = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
        if (string.IsNullOrEmpty(sFilters))
            return ErrStatus.OpenFromDisk;

        string sWorkDirFilePath = null;
        string sDocumentODMAID = null;
        do
        {
            sWorkDirFilePath = null;
            sDocumentODMAID = null;
            // Applied again before every dialog round.
            m_pProvider.EnableOpenFromDiskBtn(bEnableOpenFromDisk);
            result = m_pProvider.ReferenceSelectToAttach(sDialogTitle, sFilters, sDocumentToHighlightOdmaId, out sWorkDirFilePath, out sDocumentODMAID);
            if (result != FileDialogResult.ProcessInApplication)
                return (ErrStatus)result;

            if (!bIsImport && sWorkDirFilePath.ToLower() == sMasterWorkDirPath.ToLower())
            {
                System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                        LocalizedStrings.LinkToItselfWarning,
                        LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                continue;
            }

            if (alValidExt.Contains(Path.GetExtension(sWorkDirFilePath).ToLower()))
                break;

            string sWarningMessage;
            if (bIsImport)
                sWarningMessage = LocalizedStrings.WrongFileExtMsg;
            else if (doctype == DocType.Decal)
                sWarningMessage = LocalizedStrings.WrongDecalExtMsg;
            else
                sWarningMessage = LocalizedStrings.WrongLinkExtMsg;

            System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                    sWarningMessage,
                    LocalizedStrings.GeneralDlgTitle,
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

        }while(true);

        oDoc = CreateDSDocument(doctype);
        oDoc.WorkDirFilePath = sWorkDirFilePath;
        oDoc.DocumentODMAID = sDocumentODMAID;
        oDoc.IsReadOnly = true;
        oDoc.IsRemote = true;

        return ErrStatus.OK;

      }//using logger
    }

    /// <summary>
    /// Maps a dotted extension in any case to a DocType. Each extension appears in only one test,
    /// so the order of the tests does not matter. Anything else, for example ".pdf", gives Unknown.
    /// </summary>
    public DocType GetTypeByExtension(string sExtension)
    {
      string sExt = sExtension.ToLower();
      DocType type = DocType.Unknown;

      if (sExt == ".rfa".ToLower())
        type = DocType.Family;
      if (sExt == ".rft".ToLower())
        type = DocType.FamilyTemplate;
      if (sExt == ".rvt".ToLower())
        type = DocType.Project;
      if (sExt == ".rte".ToLower())
        type = DocType.ProjTemplate;
      if (sExt == ".dwg".ToLower() || sExt == ".dxf".ToLower() || sExt == ".dgn".ToLower() || sExt == ".sat".ToLower() || sExt == ".skp".ToLower())
        type = DocType.CADLink;
      if (sExt == ".adsk".ToLower())
        type = DocType.BuildingComp;
      if (sExt == ".ifc".ToLower() || sExt == ".ifcxml".ToLower() || sExt == ".ifczip".ToLower())
        type = DocType.IFC;
      if (sExt == ".bmp".ToLower() || sExt == ".gif".ToLower() || sExt == ".jpeg".ToLower() || sExt == ".jpg".ToLower() || sExt == ".png".ToLower() || sExt == ".tif".ToLower())
        type = DocType.Image;
      if (sExt == ".lin".ToLower())
        type = DocType.LinetypesFile;
      if (sExt == ".pat".ToLower())
        type = DocType.PatternsFile;
      if (sExt == ".adstlib".ToLower())
        type = DocType.LibraryFile;
      if (sExt == ".xml".ToLower())
        type = DocType.GbXML;
      if (sExt == ".txt".ToLower())
        type = DocType.TextFile;
      if (sExt == ".dwf".ToLower() || sExt == ".dwfx".ToLower())
        type = DocType.MarkupLink;

      return type;
    }

    /// <summary>
    /// Lists the accepted dotted extensions for each type, for SelectFileByTypeDialog. PDF and
    /// Image share one list. Types not listed return an empty list, which rejects every pick.
    /// </summary>
    private ArrayList GetExtensionsByType(DocType doctype)
    {
      ArrayList exts = new ArrayList(0);

      switch (doctype)
      {
        case DocType.Project:
          exts.Add(".rvt".ToLower());
          break;
        case DocType.Family:
          exts.AddRange(new string[] { ".rfa".ToLower(), ".adsk".ToLower() });
          break;
        case DocType.ProjTemplate:
          exts.Add(".rte".ToLower());
          break;
        case DocType.FamilyTemplate:
          exts.Add(".rft".ToLower());
          break;

        case DocType.CADLink:
          exts.AddRange(new string[] { ".dwg".ToLower(), ".dxf".ToLower(), ".dgn".ToLower(), ".sat".ToLower(), ".skp".ToLower() });
          break;
        case DocType.PDF:
        case DocType.Image:
          exts.AddRange(new string[] { ".bmp".ToLower(), ".gif".ToLower(), ".jpg".ToLower(), ".jpeg".ToLower(), ".tif".ToLower(), ".png".ToLower(), ".pdf".ToLower()  });
          break;
        case DocType.DGNSeed:
          exts.Add(".dgn");
          break;
        case DocType.ExportLayers:
          exts.Add(".txt");
          break;
        case DocType.TextFile:
          exts.Add(".txt");
          break;
        case DocType.LinetypesFile:
          exts.Add(".lin");
          break;
        case DocType.PatternsFile:
          exts.Add(".pat");
          break;
        case DocType.LibraryFile:
          exts.Add(".adstlib");
          break;
        case DocType.ImportView2D:
          exts.AddRange(new string[] { ".rvt".ToLower(), ".adsk".ToLower() });
          break;
        case DocType.GbXML:
          exts.Add(".xml");
          break;
        case DocType.BuildingComp:
          exts.Add(".adsk");
          break;
        case DocType.IFC:
          exts.Add(".ifc");
          break;
        case DocType.ImportIFC:
          exts.Add(".txt");
          break;
      }

      return exts;
    }

    /// <summary>
    /// Case-sensitive: only a literal ".rvt" extension gives RVTLink, and everything else,
    /// including ".RVT", gives CADLink.
    /// </summary>
    private DocType GetReferenceTypeByFileName(string sFilename)
    {
      DocType eResult = DocType.CADLink;
      if (Path.GetExtension(sFilename) == ".rvt")
        eResult = DocType.RVTLink;
      return eResult;
    }

    /// <summary>
    /// Splits the entries on ';' and takes the last "*." mask of each as a dotted, trimmed,
    /// lower-case extension. For example, "Project Files (*.rvt)" gives ".rvt" with the description
    /// "Project Files (*.rvt)". "*.*" entries are dropped, and ".rte" is dropped unless
    /// bAllowProjectTemplateExt is set. Returns false when nothing remains.
    /// </summary>
    private bool ParseSaveFileDialogFilters(string sOriginalFileFilters,
                                            ref List<string> alDescr,
                                            ref List<string> alExt,
                                            bool bAllowProjectTemplateExt)
    {
      if (string.IsNullOrEmpty(sOriginalFileFilters))
        return false;

      string[] TokenArray = sOriginalFileFilters.Split(new Char[] { ';' });
      foreach (string sFilter in TokenArray)
      {
        if (string.IsNullOrEmpty(sFilter))
          continue;

        // The extension ends at the last comma, or at the last ')' when the entry has no comma.
        int index = sFilter.LastIndexOf("*.");
        int lastPos = sFilter.LastIndexOf(',');
        if (-1 == lastPos)
          lastPos = sFilter.LastIndexOf(')');
        string sTokenExtension = sFilter.Substring(index + 1, lastPos - index - 1);
        sTokenExtension = sTokenExtension.Trim().ToLower();
        if (".*" == sTokenExtension)
          continue;
        if (".rte" == sTokenExtension && !bAllowProjectTemplateExt)
          continue; // ignore ".rte" if linking is started
                    // rte files are supported in the Save As and Open List dialogs

        alExt.Add(sTokenExtension);

        //There is ceratin mysterious issue with Revit.
        //It is clipping extension in Save As and Open File List dialogs 
        //only if it is the last item in the file extension list

        //   so sometimes Revit does not recognize "*.skp" extension (see EXT-4803)

        int iDel = sFilter.IndexOf(sTokenExtension);
        // The description keeps the entry up to the end of the extension and adds a closing
        // parenthesis.
        string sFileExtDescr = sFilter;
        if (-1 != iDel)
          sFileExtDescr = sFilter.Remove(iDel + sTokenExtension.Length) + ")";
        alDescr.Add(sFileExtDescr);
      }
      
      // Type libraries don't work in save as dialog, therefore user doesn't specify valid file name in save as dialog.
      if (alExt.Count == 0 || alDescr.Count == 0)
        return false;

      // workaround EXT-4803, EXT-4483
      //there are 2 items in filters, because filters list from adsk contains 2 items "*.rvt;*adsk; *.rvt;*adsk" 
      //possibly due to fact that there are 2 filters "Autodesk Revit Project" and "Model Templates" which are shown as 1.
      if (2 == alExt.Count && alExt[0].ToLower().Equals(alExt[1].ToLower()))
      {
        // Exactly two identical extensions collapse to one, and the second description is dropped
        // with it. Longer lists keep their duplicates.
        alExt.RemoveAt(1);
        alDescr.RemoveAt(1);
      }
      return true;
    }

    /// <summary>
    /// Runs the provider's Save As dialog until the new name is acceptable, then registers the
    /// created document as new, writable and remote. Each rejection deletes the document the dialog
    /// already created on the server before asking again. Rejected names are those with no
    /// extension or starting with a space, extensions not in the filters, workshared names too long
    /// for permission files, and families whose type catalog would collide. Finally, any local file
    /// at the new application path is deleted.
    /// </summary>
    public ErrStatus SaveAsDialog(ref DsDocument oRetDoc, string sCurrentFilePath, bool bIsWorkshared, string sDialogTitle, string sFileDialogFilters)
    {
      using (Logger oLogger = new Logger())
      {
        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        List<string> alFileExt = new List<string>(0);
        List<string> alFileDescriptions = new List<string>(0);
        if (!ParseSaveFileDialogFilters(sFileDialogFilters, ref alFileDescriptions, ref alFileExt, !bIsWorkshared))
          return ErrStatus.OpenFromDisk;

        // workaround for EXT-4827 issue.
        // GetFileNameByDefaultExtension doesn't return valid file name if file with such name doesn't exist.
        // To avoid this problem default file name is formatted manually here.
        DsDocument oDocByAppPath = GetDocumentByAppPath(sCurrentFilePath);
        // A registered remote document is offered by its working-directory path. Anything else is
        // offered by its bare file name only.
        if (oDocByAppPath != null && oDocByAppPath.IsRemote)
          sCurrentFilePath = oDocByAppPath.WorkDirFilePath;
        else
        {
          if (!string.IsNullOrEmpty(sCurrentFilePath))
            sCurrentFilePath = Path.GetFileName(sCurrentFilePath);
        }

        string sFileODMAID = "";
        DocType oDocType;
        do
        {
          bool bCancelled = false;
          sFileODMAID = "";
          if (false == m_pProvider.SaveAsDialog(sCurrentFilePath,
                                                alFileExt.ToArray(),
                                                alFileDescriptions.ToArray(),
                                                ref sFileODMAID, ref bCancelled))
            return ErrStatus.Cancel;

          // A false dialog result means Cancel, while the bCancelled flag maps to OpenFromDisk.
          if (bCancelled)
            return ErrStatus.OpenFromDisk;

          string sFileExt = Path.GetExtension(sFileODMAID).ToLower();
          if (string.IsNullOrEmpty(sFileExt) ||
              Path.GetFileName(sFileODMAID).StartsWith(" "))
          {
            System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                        LocalizedStrings.InvalidNameWarning,
                        LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
            m_pProvider.DeleteDocument(sFileODMAID);

            continue;
          }

          if (!alFileExt.Contains(sFileExt))
          {
            System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                    LocalizedStrings.WrongFileExtMsg,
                    LocalizedStrings.GeneralDlgTitle,
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            m_pProvider.DeleteDocument(sFileODMAID);

            continue;
          }

          if (bIsWorkshared)
          {
            long lAllowedMaxFileName = 0;
            if (!CheckWorksharedFileNameLength(sFileODMAID, ref lAllowedMaxFileName))
            {
                System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                    String.Format(LocalizedStrings.CFCreateError, String.Format(LocalizedStrings.WorksharedFileNameTooLong, lAllowedMaxFileName)),
                        LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                m_pProvider.DeleteDocument(sFileODMAID);
                continue;
            }
          }

          oDocType = GetTypeByExtension(sFileExt);
          if (DocType.Family == oDocType)
          {
            if (!CanSaveTypeCatalogFile(sCurrentFilePath, sFileODMAID))
            {
              m_pProvider.DeleteDocument(sFileODMAID);
              continue;
            }
          }
          break;
        } while (true);

        oRetDoc = CreateDSDocument(oDocType);
        oRetDoc.WorkDirFilePath = sFileODMAID;
        oRetDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sFileODMAID);
        oRetDoc.IsReadOnly = false;
        oRetDoc.IsNew = true;
        oRetDoc.IsRemote = true;

        // File.Delete does nothing when the file is missing, but throws if its folder does not
        // exist.
        File.Delete(oRetDoc.AppFilePath);

        return ErrStatus.OK;
      }//using logger
    }

    /// <summary>
    /// Save-as dialog for print output. It parses filters the way ParseSaveFileDialogFilters does,
    /// but without dropping .rte or collapsing duplicates, and passes lFilterIndex to the provider
    /// by reference. The accepted name is registered as a new writable document, and sAppPath is
    /// replaced with its application path. A local file already at that path is deleted.
    /// </summary>
    public ErrStatus PrintDocument(ref string sAppPath, string sFilters, ref uint lFilterIndex)
    {
      using (Logger oLogger = new Logger())
      {
        if (!IsConnected())
          return ErrStatus.OpenFromDisk;

        // parse all filters
        List<string> alFileExtWithDot = new List<string>();
        List<string> alFileDescr = new List<string>();

        // take extension from incoming string
        string[] TokenArray = sFilters.Split(new Char[] { ';' });
        foreach (string sFilter in TokenArray)
        {
          if (string.IsNullOrEmpty(sFilter))
            continue;

          int iBegin = sFilter.LastIndexOf("*.");
          int iEnd = sFilter.LastIndexOf(',');
          if (iEnd == -1)
            iEnd = sFilter.LastIndexOf(')');
          // For example, "PDF (*.pdf)" gives ".pdf", the text between the last "*" and the closing
          // parenthesis.
          string sTokenExtension = sFilter.Substring(iBegin + 1, iEnd - iBegin - 1);
          if (".*" == sTokenExtension.ToUpper())
            continue;

          alFileExtWithDot.Add(sTokenExtension);

          //There is ceratin mysterious issue with Revit.
          //It is clipping extension in Save As and Open File List dialogs 
          //only if it is the last item in the file extension list

          //   so sometimes Revit does not recognize "*.skp" extension (see EXT-4803)

          int iDel = sFilter.IndexOf(sTokenExtension);
          string sFileExtDescr = sFilter;
          if (-1 != iDel)
            sFileExtDescr = sFilter.Remove(iDel + sTokenExtension.Length) + ")";
          alFileDescr.Add(sFileExtDescr);
        }

        bool bIsCancel = false;
        
        string sPrintFileODMAID = "";
        string sFileExt;
        for (;;)
        {
          sPrintFileODMAID = "";
          bIsCancel = false;

          if (!m_pProvider.SaveAsDialog (sAppPath,
                                        alFileExtWithDot.ToArray(),
                                        alFileDescr.ToArray(),
                                        ref sPrintFileODMAID, ref bIsCancel, ref lFilterIndex))
            return ErrStatus.Cancel;
          if (bIsCancel)
            return ErrStatus.OpenFromDisk;

          sFileExt = Path.GetExtension(sPrintFileODMAID).ToLower();

          if (string.IsNullOrEmpty(sFileExt))
          {
            System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                    LocalizedStrings.InvalidNameWarning,
                    LocalizedStrings.GeneralDlgTitle,
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            m_pProvider.DeleteDocument(sPrintFileODMAID);
            continue;
          }

          if (alFileExtWithDot.Contains(sFileExt))
            break;

          System.Windows.Forms.MessageBox.Show(DocStorage.Instance.AppWindow,
                  LocalizedStrings.WrongFileExtMsg,
                  LocalizedStrings.GeneralDlgTitle,
                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
          m_pProvider.DeleteDocument(sPrintFileODMAID);

        }

        DocType oDocType = GetTypeByExtension(sFileExt);
        DsDocument oPrintDoc = null;
        oPrintDoc = CreateDSDocument(oDocType);
        // workaround HSB-13434:
        // 0 bounding rectangle is printed to user derictory when revit shuts down during file printing 
        // (i.e. double click on Revit pipe item in printing progress dialog)
        // There are several problems with print dialog, first and main of them is cleaning of temporary items
        // after printing has finished, the second one is incorrect title in Print dialog
        // These problems are not present in QAT Print push button.
        oPrintDoc.WorkDirFilePath = sPrintFileODMAID;
        oPrintDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sPrintFileODMAID);
        oPrintDoc.IsReadOnly = false;
        oPrintDoc.IsNew = true;
        oPrintDoc.IsRemote = true;
        sAppPath = oPrintDoc.AppFilePath;

        // remove duplicate copy of file
        if (File.Exists(oPrintDoc.AppFilePath))
          File.Delete(oPrintDoc.AppFilePath);

        return ErrStatus.OK;
      } // using logger
    }

    /// <summary>
    /// Returns empty when no session can be established. Reading it may trigger a login.
    /// </summary>
    public string UserName
    {
      get
      {
        // not connected - returns empty string
        if (!IsConnected())
          return "";

        return m_pProvider.GetUserName();
      }
    }

    /// <summary>
    /// Returns this assembly when the requested name matches its full or simple name. For names
    /// starting with the interop prefix, it loads pwintegrator.Interop.dll from the parent of this
    /// assembly's folder; for an assembly in X\Y, it loads X\pwintegrator.Interop.dll. Other names
    /// return null, leaving resolution to the runtime. It is only attached while the constructor
    /// runs.
    /// </summary>
    Assembly CurrentDomain_AssemblyResolve(object sender,
                                               ResolveEventArgs args)
    {
        if (
            this.GetType().Assembly.GetName().FullName == args.Name ||
            this.GetType().Assembly.GetName().Name == args.Name
            )
            return this.GetType().Assembly;

        // This StartsWith is case-sensitive.
        if (args.Name.StartsWith(integratorInteropName))
        {
            //find path where PWIntegration distributive is installed
            string sIntegratorSVEPath = Path.GetDirectoryName(this.GetType().Assembly.Location);
            DirectoryInfo oDirInfo = Directory.GetParent(sIntegratorSVEPath);
            string sPWPath = oDirInfo.FullName;
            string sPWIntegratorInteropPath = Path.Combine(sPWPath, "pwintegrator.Interop.dll");

            return Assembly.LoadFrom(sPWIntegratorInteropPath);
        }
        return null;
    }

    private const string integratorInteropName = "pwintegrator.Interop";
    /// <summary>
    /// Uploads a local folder into a server folder. Returns false when no session can be
    /// established.
    /// </summary>
    public bool ExportFolder(string sLocalPath, string sPWFolderPath)
    {
      if (!IsConnected())
        return false;

      return m_pProvider.ImportLocalFolderToPW(sPWFolderPath, sLocalPath);
    }

    /// <summary>
    /// Folder picker. The provider's result is cast to ErrStatus in the same way as in the
    /// reference dialog.
    /// </summary>
    public ErrStatus SelectFolder(ref string sFolderODMAID, string sExtraBtnText)
    {
      if (!IsConnected())
        return ErrStatus.OpenFromDisk;

      PWIntegratorNet.FileDialogResult result = m_pProvider.SelectFolder(ref sFolderODMAID, sExtraBtnText);
      return (ErrStatus)result;
    }

    /// <summary>
    /// This and the following lookups return an empty string when no session can be established, so
    /// reading them may trigger a login.
    /// </summary>
    public string GetFolderPath(string sFolderODMAID)
    {
      if (!IsConnected())
        return "";
      return m_pProvider.GetFolderPath(sFolderODMAID);
    }

    public string GetFolderMoniker(string sFolderODMAID)
    {
      if (!IsConnected())
        return "";
      return m_pProvider.GetFolderMoniker(sFolderODMAID);
    }

    public string GetDocumentMoniker(string sDocumentODMAID)
    {
      if (!IsConnected())
        return "";
      return m_pProvider.GetDocumentMoniker(sDocumentODMAID);
    }

    public string GetDocumentODMAID(string sLocalPath)
    {
      if (!IsConnected())
        return "";
      return m_pProvider.LocalPathToODMAID(sLocalPath);
    }

    /// <summary>
    /// Creates a new GUID-named folder under the system temp path and returns its path, or empty if
    /// the temp path is missing. GetTempPath already ends with a separator, so the GUID is appended
    /// directly.
    /// </summary>
    public string TempDirectory()
    {
      string sTempDirectory = Path.GetTempPath();
      if (!Directory.Exists(sTempDirectory))
        return "";

      sTempDirectory += Guid.NewGuid().ToString();
      DirectoryInfo dirInfo = Directory.CreateDirectory(sTempDirectory);
      if (dirInfo.Exists)
        return sTempDirectory;

      return "";
    }
    /// <summary>
    /// Reserves a unique temp name. GetTempFileName creates an empty file, which is deleted at
    /// once, and the name is returned with the base file's extension; for example, "...\tmp1A.tmp"
    /// with "a.rvt" gives "...\tmp1A.rvt". No file exists afterwards, and any failure gives empty.
    /// </summary>
    public string GetTempFilePath(string sBaseFilePath)
    {
      if (string.IsNullOrEmpty(sBaseFilePath))
        return "";
      string sTempPath = "";

      try
      {
        sTempPath = System.IO.Path.GetTempFileName();
        System.IO.File.Delete(sTempPath);
      }
      catch (System.Exception)
      {
        return "";
      }
      return Path.GetDirectoryName(sTempPath) + "\\" +
             Path.GetFileNameWithoutExtension(sTempPath) +
             Path.GetExtension(sBaseFilePath);
    }

    /// <summary>
    /// Decides whether the application may modify a permission file that is about to change. A file
    /// is allowed without close tracking when there is no session, when it does not end with one of
    /// the PermissionFiles suffixes, or when it is not on the mapped drive. For a file that belongs
    /// to a central file's backup folder, the answer depends on several things: whether the central
    /// file is open in the application, whether it is read-only or writable on the server, and
    /// whether its permissions are already checked out. A successful checkout also starts the
    /// check-in thread.
    /// </summary>
    public PermResult HandleBeforeDatFilesModified(string sHandledFilePath)
    {
        if (!m_bIsConnected)
        {
            return PermResult.AllowOpenIgnoreClose;
        }

        bool bPermissionFile = false;
        foreach (string s in PermissionFiles.Files)
        {
            // Suffix match on the lower-cased path, so the PermissionFiles.Files entries are
            // compared exactly as written.
            if (sHandledFilePath.ToLower().EndsWith(s))
            {
                bPermissionFile = true;
                break;
            }
        }
        if (!bPermissionFile)
        {
            return PermResult.AllowOpenIgnoreClose;
        }

        // if permission file is saved to working directory
        // then do not process it by DocStorage
        if (!IsPathStartsWithMapppedDrive(sHandledFilePath))
        {
            return PermResult.AllowOpenIgnoreClose;
        }

        foreach (DsDocument docCF in m_htDocuments.Values)
        {
            if (DocType.CentralFile == docCF.DocType)
            {
                string sPermFilesDirectory = "";
                try
                {
                    // The first permission document's folder stands for all of them. A central
                    // file without permission documents makes this throw, which allows the change
                    // and ends the search.
                    sPermFilesDirectory = Path.GetDirectoryName((docCF.PermissionDocs[0] as DsDocument).AppFilePath);
                }
                catch (System.Exception)
                {
                    Logger.WriteError("HandleBeforeDatFilesModified: Failed to obtain backup folder for " + sHandledFilePath);

                    return PermResult.AllowOpenIgnoreClose;
                }

                if (sPermFilesDirectory.ToLower() != Path.GetDirectoryName(sHandledFilePath).ToLower())
                {
                    continue;
                }

                bool bFileFound = false;
                foreach (DsDocument docPD in docCF.PermissionDocs)
                {
                    // Server names are the central file's base name, an underscore and the file
                    // name. For central "Model.rvt" and handled "P:\...\Model_backup\Perm.dat",
                    // the expected name is "model_perm.dat".
                    if (Path.GetFileName(docPD.WorkDirFilePath).ToLower() ==
                         Path.GetFileNameWithoutExtension(docCF.WorkDirFilePath).ToLower() + "_" +
                         Path.GetFileName(sHandledFilePath).ToLower())
                    {
                        bFileFound = true;
                        break;
                    }
                }
                if (!bFileFound)
                {
                    return PermResult.AllowOpenIgnoreClose;
                }

                // start of tracking of permission file
                {
                    long lCurrentTime = System.DateTime.Now.Ticks;

                    if (docCF.IsOpenInRevit)
                    {
                        if (docCF.IsReadOnly)
                        {
                            Logger.WriteWarning("PD " + sHandledFilePath + " is denied to modify because it is related to read-only CF open in Revit");

                            // Messages are throttled per central file: one is shown only if more
                            // than one second has passed since the last recorded denial. The time
                            // is updated on every denial, so a steady stream of denials less than
                            // a second apart shows only the first message.
                            if (lCurrentTime > docCF.LastPermissionFileCheckoutErrorTime + TimeSpan.TicksPerSecond * 1)
                            {
                              System.Windows.Forms.MessageBox.Show(AppWindow,
                                  String.Format(LocalizedStrings.CFReadOnlyError, Path.GetFileName(docCF.AppFilePath)),
                                  LocalizedStrings.GeneralDlgTitle,
                                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            }
                            docCF.LastPermissionFileCheckoutErrorTime = System.DateTime.Now.Ticks;
                            return PermResult.DenyOpen;
                        }
                        else
                        {
                            Logger.WriteWarning("PD " + sHandledFilePath + " related to CF opened in Revit, ignored");
                            return PermResult.AllowOpenNotifyClose;
                        }
                    }
                    else // revit project is not open
                    {
                        if (!docCF.IsWritable)
                        {
                            Logger.WriteWarning("PD " + sHandledFilePath + " is denied to modify because it is related to CF which can't be updated on server");

                            if (lCurrentTime > docCF.LastPermissionFileCheckoutErrorTime + TimeSpan.TicksPerSecond * 1)
                            {
                              System.Windows.Forms.MessageBox.Show(AppWindow,
                                string.Format(LocalizedStrings.CFCantBeWrittenError, Path.GetFileName(docCF.AppFilePath)),
                                LocalizedStrings.GeneralDlgTitle, 
                                MessageBoxButtons.OK, 
                                MessageBoxIcon.Exclamation);
                            }
                            docCF.LastPermissionFileCheckoutErrorTime = System.DateTime.Now.Ticks;
                            return PermResult.DenyOpen;
                        }
                        else
                        {
                            if (!docCF.WritingPermissionDocuments)
                            {
                                // Stamped on every permitted access, both before and after a
                                // checkout.
                                docCF.LastPermissionFileAccessTime = System.DateTime.Now.Ticks;

                                // Writable permission documents with a running check-in thread are
                                // already checked out. A running thread on its own also skips the
                                // checkout.
                                if (!(docCF.PermissionDocs[0] as DsDocument).IsReadOnly &&
                                    docCF.PermissionsCheckinThreadStarted)
                                {
                                    Logger.WriteWarning("PD " + sHandledFilePath + " is already checked out");
                                    return PermResult.AllowOpenNotifyClose;
                                }

                                if (docCF.PermissionsCheckinThreadStarted)
                                {
                                    Logger.WriteWarning("PD " + sHandledFilePath + " not need to check out because check in thread is in progress");
                                    return PermResult.AllowOpenNotifyClose;
                                }

                                ErrStatus es = docCF.CheckoutPermissionDocuments();
                                if (es == ErrStatus.OK)
                                {
                                    docCF.LastPermissionFileAccessTime = System.DateTime.Now.Ticks;
                                    docCF.StartPermissionFileCheckInThread();
                                    return PermResult.AllowOpenNotifyClose;
                                }
                                else
                                {
                                    lCurrentTime = System.DateTime.Now.Ticks;

                                    if (lCurrentTime > docCF.LastPermissionFileCheckoutErrorTime + TimeSpan.TicksPerSecond * 1)
                                    {
                                        // The message names the lock owner when the server reports
                                        // one.
                                        string sOwnerName = docCF.GetPermissionDocumentsOwnerName();

                                        if (string.IsNullOrEmpty(sOwnerName))
                                        {
                                          System.Windows.Forms.MessageBox.Show(AppWindow,
                                              String.Format(LocalizedStrings.UnableCheckoutPermissions, docCF.AppFilePath),
                                          LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                        }
                                        else
                                        {
                                          System.Windows.Forms.MessageBox.Show(AppWindow,
                                               String.Format(LocalizedStrings.UnableCheckoutPermissionsWithUserName, docCF.AppFilePath, sOwnerName),
                                               LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                        }
                                    }

                                    Logger.WriteWarning("PD " + sHandledFilePath + " is denied to modify because it is locked on server");
                                    docCF.LastPermissionFileCheckoutErrorTime = System.DateTime.Now.Ticks;
                                    return PermResult.DenyOpen;
                                }
                            }
                        }
                    }
                }
                // end of tracking of permission file
            }
        }
        // Reached when no central file claims the file's folder.
        return PermResult.AllowOpenIgnoreClose;
    }

    public bool FinishClosingAfterSaveAs()
    {
      return m_pProvider.FinishClosing();
    }

    public string PWInstallPath
    {
      get
      {
        return m_pProvider.PWInstallPath;
      }
    }

    public bool IsUseCaptiveVar()
    {
      return m_pProvider.IsUseCaptive;
    }

    /// <summary>
    /// Opens a link of a registered master for the application. If a registered document with the
    /// link path is open in the application, the result is OpenFromDisk; otherwise that document is
    /// reused. For a local copy, a link waiting in its local reference set is opened like any file,
    /// and other links are checked against the central file's server references. An element ID the
    /// server does not list gives OpenFromDisk.
    /// </summary>
    public ErrStatus OpenLink(DsDocument oMasterDoc, string sLocalLinkPath, ulong uiLinkID, bool bReadOnly, ref DsDocument oLinkDoc)
    {
      using (Logger oLogger = new Logger())
      {
        oLinkDoc = null;

        foreach (DsDocument oDoc in m_htDocuments.Values)
        {
          if (oDoc.AppFilePath.ToLower() == sLocalLinkPath.ToLower())
          {
            if (oDoc.IsOpenInRevit)
              return ErrStatus.OpenFromDisk;
            
            oLinkDoc = oDoc;
            break;
          }
        }

        if (DocType.LocalCopy == oMasterDoc.DocType)
        {
          RefInfo refInfoToAdd = oMasterDoc.GetRefInfoFromLocalRefSetToAdd(uiLinkID);
          if (refInfoToAdd != null)
          {
            return PrepareFileForOpening(sLocalLinkPath, DocType.Project,
                                            ref oLinkDoc, true, bReadOnly,
                                            false);
          }
          // reset oMasterDoc - compare links in central file
          oMasterDoc = oMasterDoc.CentralFile;
        }
        IDictionary<ulong, PWIntegratorNet.PWProvider.ReferenceInformation> references = m_pProvider.GetDocumentReferences(oMasterDoc.DocumentODMAID);

        bool bElementFound = false;
        foreach (PWProvider.ReferenceInformation refern in references.Values)
        {
          if (uiLinkID == refern.ElementID)
          {
            bElementFound = true;
            break;
          }
        }

        if (!bElementFound)
          return ErrStatus.OpenFromDisk;

        string sWorkDirFilePath = GetWorkDirPath(sLocalLinkPath, DocType.RVTLink);
        if (string.IsNullOrEmpty(sWorkDirFilePath))
          return ErrStatus.Fail;

        // workaround: sometimes links are checked out despite we can open them in RO mode
        bool bIsReadOnly = bReadOnly;
        // The provider can change bIsReadOnly, and the document takes that final value.
        if (!
            m_pProvider.OpenLinkAsNewDocument(oMasterDoc.WorkDirFilePath,
                                                                 sWorkDirFilePath,
                                                                 uiLinkID,
                                                                 ref bIsReadOnly))
          return ErrStatus.Fail;

        if (oLinkDoc == null)
        {
          oLinkDoc = CreateDSDocument(DocType.Project);
          oLinkDoc.WorkDirFilePath = sWorkDirFilePath;
          oLinkDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
          oLinkDoc.IsRemote = true;
        }
        oLinkDoc.IsReadOnly = bIsReadOnly;
        return ErrStatus.OK;
      }//using logger
    }

    /// <summary>
    /// Computes how long a workshared file name may be so that permission file names built from it
    /// still fit. For example, a server value of 101 gives 100, minus
    /// PermissionFiles.MaxFileNameLength and one underscore. A server value of 1 fails at once
    /// without setting the ref. Otherwise the limit is reported even when the name is too long.
    /// </summary>
    public bool CheckWorksharedFileNameLength(string sFilePath, ref long lAllowedMaxFileName)
    {
        long lMaxFileNameLength = m_pProvider.GetMaxFileName() - 1;// Server returns max file name +1 (due to trailing symbol)
        if (0 == lMaxFileNameLength)
          return false;

        //subtract from max file name length length of _cf file suffix, -dX, and underscore
        lMaxFileNameLength -= PermissionFiles.MaxFileNameLength;
        //account for underscore between central file name and id file name
        lMaxFileNameLength -= "_".Length;

        // return this sum as max available file length for central file
        lAllowedMaxFileName = lMaxFileNameLength;
        if (lMaxFileNameLength < Path.GetFileName(sFilePath).Length)
          return false;

      return true;
    }

    /// <summary>
    /// Opens an application path from the server without dialogs and registers it, or returns null.
    /// Decals use InitLink. Read-only requests open read-only, with the permission flag set when
    /// the type is Permission. All others open for writing without prompts, and the registered flag
    /// reflects what the provider granted.
    /// </summary>
    public DsDocument OpenDocumentByAppPath(string sAppPath, DocType doctype, bool bAsReadOnly)
    {
      using (Logger oLogger = new Logger())
      {
        string sWorkDirFilePath = GetWorkDirPath(sAppPath, doctype);
        if (string.IsNullOrEmpty(sWorkDirFilePath))
          return null;

        string sLocalPath = "";
        string sDocumentODMAID = "";
        bool bIsReadOnly = bAsReadOnly;
        bool bCancelled = false;
        bool bOperationPerformed = false;

        if (DocType.Decal == doctype)
        {
          sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
          sLocalPath = m_pProvider.InitLink(sDocumentODMAID);
          if (!string.IsNullOrEmpty(sLocalPath))
            bOperationPerformed = true;
        }
        else if (bAsReadOnly)
        {
          bOperationPerformed = OpenDocumentReadOnly(sWorkDirFilePath, ref sLocalPath, ref sDocumentODMAID, DocType.Permission == doctype);
        }
        else
        {
          bOperationPerformed = OpenDocumentReadWrite(sWorkDirFilePath, ref sLocalPath, ref sDocumentODMAID, ref bIsReadOnly, true, ref bCancelled);
        }
        if (bOperationPerformed)
        {
          DsDocument oDoc = CreateDSDocument(doctype);
          oDoc.WorkDirFilePath = sLocalPath;
          oDoc.DocumentODMAID = sDocumentODMAID;
          oDoc.IsReadOnly = bIsReadOnly;
          oDoc.IsRemote = true;
          return oDoc;
        }
        return null;
      }//using logger
    }

    /// <summary>
    /// Opens a topic of the help file under the install path through HtmlHelpW with
    /// HH_DISPLAY_TOPIC; "topic" becomes "topic.html". If the file is missing, an error is shown
    /// instead.
    /// </summary>
    public void ShowHelp(string sHelpTopicName)
    {
      string sPWHelpFilePath = PWInstallPath + HelpFileName;

      // switch to Help method
      if(!File.Exists(sPWHelpFilePath))
      {
        System.Windows.Forms.MessageBox.Show( AppWindow,
                string.Format(LocalizedStrings.HelpFileNotFound, Path.GetFileName(sPWHelpFilePath)),
                LocalizedStrings.GeneralDlgTitle,
                MessageBoxButtons.OK, MessageBoxIcon.Error);
        return;
      }

        HtmlHelp(DocStorage.ApplicationHwnd, sPWHelpFilePath, HH_DISPLAY_TOPIC, sHelpTopicName + ".html");
    }

    [DllImport("hhctrl.ocx", EntryPoint = "HtmlHelpW", CharSet = CharSet.Unicode)]
    private static extern int HtmlHelp(IntPtr caller,
                                       string file,
                                       uint command,
                                       string topicname);

    /// <summary>
    /// Finds the LocalCopy whose central file is the given document, or whose central file lists it
    /// as a permission document. The first match wins, and null is returned if there is none.
    /// </summary>
    private DsDocument GetLocalCopyDoc(DsDocument oWorksharedDoc)
    {
        foreach (DsDocument oDoc in m_htDocuments.Values)
        {
            if (DocType.LocalCopy == oDoc.DocType)
            {
                if (oDoc.CentralFile.DocID == oWorksharedDoc.DocID)
                    return oDoc;

                foreach (DsDocument oPermDoc in oDoc.CentralFile.PermissionDocs)
                {
                    if (oPermDoc.DocID == oWorksharedDoc.DocID)
                        return oDoc;
                }
            }
        }
        return null;
    }

    /// <summary>
    /// True only when a login was recorded and the connection is live. Unlike IsConnected, it never
    /// triggers a login.
    /// </summary>
    public bool IsLoggedIn
    {
      get
      {
        if (m_loginWasPerformed && m_bIsConnected)
          return true;
        return false;
      }
    }
    /// <summary>
    /// Clears both flags so that the next IsConnected logs in again. The drive alias and the
    /// registered documents are left as they are.
    /// </summary>
    private void Provider_ServerConnectionLost(object sender, EventArgs e)
    {
      m_bIsConnected = false;
      m_loginWasPerformed = false;
    }

    /// <summary>
    /// Blocks saving a family under a new name when the original has a type catalog (a .txt with
    /// the same folder and base name) and a catalog with the new name already exists on the server.
    /// For example, saving "P:\a\Door.rfa" as "P:\b\Window.rfa" checks "P:\b\Window.txt". Having no
    /// original path, or no original catalog, allows the save.
    /// </summary>
    private bool CanSaveTypeCatalogFile( string sOriginalFamilyPath, string sNewFamilyPath)
    {
      if (string.IsNullOrEmpty(sOriginalFamilyPath))
        return true;

      string sOriginalTypeCatalogFilePath = Path.Combine(Path.GetDirectoryName(sOriginalFamilyPath),
                                                         Path.GetFileNameWithoutExtension(sOriginalFamilyPath) + ".txt");
      if (!File.Exists(sOriginalTypeCatalogFilePath))
        return true;

      string sNewTypeCatalogFilePath = Path.Combine(Path.GetDirectoryName(sNewFamilyPath),
                                                     Path.GetFileNameWithoutExtension(sNewFamilyPath) + ".txt");
      // check if .txt file exists on server
      string sODMAID = this.m_pProvider.LocalPathToODMAID(sNewTypeCatalogFilePath);
      if (!string.IsNullOrEmpty(sODMAID))
      {
        System.Windows.Forms.MessageBox.Show(AppWindow,
                  String.Format(LocalizedStrings.TypeCatalogFileExistsError, Path.GetFileName(sNewTypeCatalogFilePath)),
                  LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
        return false;
      }
      return true;
    }
    public string PWRegistryKey
    {
        get
        {
            return m_pProvider.PWRegistryKey;
        }
    }

    /// <summary>
    /// Refreshes the local copy for an application path. Returns false when no ODMAID is found,
    /// which includes the case where no session can be established.
    /// </summary>
    public bool UpdateLocalCopyByAppPath(string sAppFilePath)
    {
        string sODMAID = DocStorage.Instance.GetDocumentODMAID(sAppFilePath);
        if (!string.IsNullOrEmpty(sODMAID))
        {
            string sNewPath = "";
            return m_pProvider.UpdateLocalCopy(sODMAID,ref sNewPath, true);
        }

        return false;
    }

    public void RecordFeature(string sFeatureCommandID, string sLocalFilePath)
    {
        m_pProvider.RecordFeature(sFeatureCommandID,sLocalFilePath);
    }

    /// <summary>
    /// Write-only. The value goes straight to the provider.
    /// </summary>
    public string ApplicationKey
    {
        set
        {
            m_pProvider.SetApplicationKey(value);
        }
    }

    public string GetLocalPathByOdmaid(string odmaid)
    {
      return m_pProvider.ODMAIDToLocalPath(odmaid);
    }

    /// <summary>
    /// Calls the provider's DDE-open entry point directly, with a null sender, the ODMAID and the
    /// read-only flag.
    /// </summary>
    public void OpenDocumentInApplication(string odmaid, bool readOnly)
    {
      m_pProvider.OnDDEOpenDocument(null, new PWIntegratorNet.PWProvider.OpenEventArgs(odmaid, readOnly));
    }

    /// <summary>
    /// Signatures of the public events. oLocalCopyDoc is the result of GetLocalCopyDoc and may be
    /// null.
    /// </summary>
    public delegate void OpenDocFromPWEventHandler(object sender, DsDocument oDoc);
    public delegate void ReferencesChangedEventHandler(DsDocument oChangedDoc, bool bCalledByServer, List<string> sUpdatedRefsPath, DsDocument oLocalCopyDoc);
    public delegate void WorksharedFileChangedEventHandler(DsDocument oChangedDoc, DsDocument oLocalCopyDoc);
    public delegate void WorksharedFileLockedEventHandler(DsDocument oChangedDoc, DsDocument oLocalCopyDoc, bool bIsLocked);
  }
}
