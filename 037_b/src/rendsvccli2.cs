/// <summary>
/// Wraps a native library behind managed static methods: aaApi and aaRendsvc forward each call to
/// Module1, cast flag enums to uint, and turn its integer results into bools, enum values or
/// strings. The enums and the JobData and ServerStatus classes name the values and records for job
/// and server status, and RendsvcResources names string resource IDs. In namespace b,
/// ModuleUninitializer keeps one shared instance that stacks event handlers under a static lock and
/// runs them when the application domain unloads or the process exits.
/// </summary>
abstract public class RendsvcResources {

    public RendsvcResources()
    {
    }

    public enum ResourceID {
        ActiveJobsTitleFmt = 151,
        Error = 152,
        NotRunning = 153,
        Active = 154,
        Queued = 155,
        Running = 156,
        Pausing = 157,
        Paused = 158,
        Unknown = 159,
        Working = 160,
        StopJob = 161,
        StopJobConfirmFmt = 164,
        PauseJob = 162,
        ResumeJob = 163,
        ProgressTitle = 165,
        StoppingJobFmt = 166,
        PausingJobFmt = 167,
        ResumingJobFmt = 168,
        Comment = 169,
        Cancel = 170,
        JobID_Text = 171,
        JobName_Text = 172,
        PWDataSource_Text = 173,
        User_Text = 174,
        StartTime_Text = 175,
        Duration_Text = 176,
        NumDocs_Text = 177,
        NumDocsInProgress_Text = 178,
        NumDocsSuccess_Text = 179,
        NumDocsFailure_Text = 180,
    }

}


abstract public class aaApi {

    public aaApi()
    {
    }

    public enum ErrorCode {
        Undefined = 0,
        AAERR_DMS_ERR_RENDSVC_SERVER_ERROR = 58968,
    }

    public enum LoginAuthMode{
        Undefined = 0,
        Native = 1,
        Windows = 2,
        STS = 3,
        OIDC = 4,
    }

    unsafe public static void SetCurrentSession( System.IntPtr ptr )
    {
        // The IntPtr is handed over as a raw pointer with no check for zero.
        Module1.aaApi_SetCurrentSession( (void*) ptr );
    }

    public static aaApi.ErrorCode GetLastErrorId()
    {
        return (aaApi.ErrorCode) Module1.aaApi_GetLastErrorId();
    }

    unsafe public static string GetLastErrorMessage()
    {
        var ptr = Module1.aaApi_GetLastErrorMessage();
        // A null native pointer yields null rather than an empty string; otherwise the characters
        // are read up to the terminating zero.
        return (ptr == null) ? null : new string(ptr) ;
    }

    unsafe public static string GetLastErrorDetail()
    {
        var ptr = Module1.aaApi_GetLastErrorDetail();
        return (ptr == null) ? null : new string(ptr);
    }

    unsafe public static string GetCurrentUserName()
    {
        // The current user must be selected before a property can be read; if selection returns
        // anything but exactly 1, the method returns null without reading.
        if ( 1 != Module1.aaApi_SelectUser( Module1.aaApi_GetCurrentUserId() ) )
            return null;
        var ptr = Module1.aaApi_GetUserStringProperty( 2, 0);
        return (ptr == null) ? null : new string(ptr);
    }
}


abstract public class aaRendsvc {

    public aaRendsvc()
    {
    }

    public enum JobDataStatus {
        Idle = 0,
        Active = 1,
        Pausing = 3,
        Paused = 4,
        TempPausing = 5,
        TempPaused = 6,
        Queued = 7,
    }

    /// <summary>
    /// Bit flags, so values combine with bitwise OR.
    /// </summary>
    [System.Flags] public enum JobDataFlag {
        IsTransient = 0x00000001,
    }

    public enum ServiceStatus {
        Undefined = 0,
        Running = 1,
        Stopped = 2,
        Pausing = 3,
        Paused = 4,
    }

    [System.Flags] public enum PauseJobFlag {
        None = 0,
    }

    [System.Flags] public enum ResumeJobFlag {
        None = 0,
    }

    [System.Flags] public enum StopJobFlag {
        None = 0,
    }

    [System.Flags] public enum ServerStatusFlag {
        IsCallerAuthorized = 0x00000001,
    }

    /// <summary>
    /// Bits can be combined to ask for both parts at once, for example ServiceStatus | ActiveJobs
    /// gives 3.
    /// </summary>
    [System.Flags] public enum GetServerStatusFlag {
        None = 0x00000000,
        ServiceStatus = 0x00000001,
        ActiveJobs = 0x00000002,
    }

    public class JobData
    {
        public aaRendsvc.JobDataFlag Flags;
        public int JobID;
        public string JobName;
        public aaRendsvc.JobDataStatus JobStatus;
        public string PWDataSource;
        public string User;
        public System.DateTime StartTimeUtc;
        public System.TimeSpan Duration;
        public int NumDocs;
        public int NumDocsInProgress;
        public int NumDocsSuccess;
        public int NumDocsFailure;
    }

    public class ServerStatus
    {
        public aaRendsvc.ServerStatusFlag Flags;
        public aaRendsvc.ServiceStatus ServiceStatus;
        public aaRendsvc.JobData[] JobsData;
    }

    /// <summary>
    /// Only a native result of exactly 1 counts as success; 0 or any other value returns false.
    /// </summary>
    public static bool PauseJob( aaRendsvc.PauseJobFlag flags, int jobID )
    {
        return 1 == Module1.aaRendsvc_PauseJob( (uint)flags, jobID );
    }

    public static bool ResumeJob( aaRendsvc.ResumeJobFlag flags, int jobID )
    {
        return 1 == Module1.aaRendsvc_ResumeJob( (uint)flags, jobID );
    }
}


namespace b {
  /// <summary>
  /// Handlers are pushed onto this stack, so they run newest first: with A added before B,
  /// unloading calls B and then A.
  /// </summary>
  internal class ModuleUninitializer : System.Collections.Stack
  {
    // Thread safe lock
    private static object @lock = new object();

    /// <summary>
    /// Set once by the static constructor, which makes it the single instance that every handler is
    /// added to.
    /// </summary>
    internal static ModuleUninitializer _ModuleUninitializer;


    [System.Security.SecuritySafeCritical]
    internal void AddHandler (System.EventHandler handler)
    {
      // Monitor.Enter with a ref flag sets lockTaken only once the lock is held, so the finally
      // block never exits a lock that was not entered.
      bool lockTaken = false;
      System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
      try
      {
        System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
        System.Threading.Monitor.Enter (@lock, ref lockTaken);
        // The handler is prepared when it is added, so it does not need preparing later while the
        // domain is unloading.
        System.Runtime.CompilerServices.RuntimeHelpers.PrepareDelegate (handler);
        Push (handler);
      }
      finally
      {
        if (lockTaken)
        {
          System.Threading.Monitor.Exit (@lock);
        }
      }
    }

    [System.Security.SecurityCritical]
    static ModuleUninitializer ()
    {
      // The private constructor subscribes this one instance to both unload events.
      _ModuleUninitializer = new ModuleUninitializer();
    }

    [System.Security.SecuritySafeCritical]
    private ModuleUninitializer()
    {
      System.EventHandler eventHandler = new System.EventHandler (SingletonDomainUnload);
      // The same delegate is attached to both DomainUnload and ProcessExit.
      System.AppDomain.CurrentDomain.DomainUnload += eventHandler; 
      System.AppDomain.CurrentDomain.ProcessExit += eventHandler;
    }


    [
      System.Security.SecurityCritical,
      System.Runtime.ConstrainedExecution.PrePrepareMethod
    ]
    private void SingletonDomainUnload (object source, System.EventArgs arguments)
    {
      bool lockTaken = false;
      System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
      try {
        System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
        System.Threading.Monitor.Enter (@lock, ref lockTaken);
        System.Collections.IEnumerator enumerator = base.GetEnumerator();
        try
        {
          // The handlers run inside the lock, so AddHandler calls from other threads wait until
          // they finish. An exception from one handler skips the rest but still passes through
          // both finally blocks.
          while (enumerator.MoveNext())
          {
            ((System.EventHandler)enumerator.Current) (source, arguments);
          }
        }
        finally
        {
          // The enumerator is disposed only if it implements IDisposable.
          System.IDisposable disposable = enumerator as System.IDisposable;
          if (disposable != null)
          {
            disposable.Dispose();
          }
        }

      }
      finally
      {
        // The lock is released only if Enter actually took it.
        if (lockTaken)
        {
          System.Threading.Monitor.Exit (@lock);
        }
      }
    }
  } // class ModuleUninitializer

} // namespace
