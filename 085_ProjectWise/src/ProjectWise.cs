/*
 * Provides the process-wide entry points for the native API. Error and PwException read the native
 * last-error state, so a PwException reflects the most recent failing native call. Api initializes
 * the library once under a lock and uninitializes it when the AppDomain unloads. It also searches
 * the registry for the newest installation at or above a minimum file version and appends that
 * installation's bin folder to the environment path. Logging exposes the native error-log file and
 * write mode.
 */
using System;
using System.Diagnostics;
using System.Security;
using System.Text.RegularExpressions;
using Microsoft.Win32;
using static ProjectWise.NativeMethods;

namespace ProjectWise
{
    public static partial class Error
    {
        public static ErrorCode GetLast()
        { 
            unsafe
            {
                return (ErrorCode)aaApi_GetLastErrorId();
            }
        }
    }
    
    public class PwException : Exception
    {
        public readonly ErrorCode ErrorId;

        /// <summary>
        /// Message text and ErrorId are both read at construction, so the exception must be created
        /// before another native call changes the last-error state.
        /// </summary>
        internal unsafe PwException() : base(GetErrorText(aaApi_GetLastErrorMessage(), aaApi_GetLastErrorDetail()))
        {
            unsafe
            {
                ErrorId = (ErrorCode)aaApi_GetLastErrorId();
            }
        }

        /// <summary>
        /// Both pointers null gives "Unknown error"; if only one is non-null, that text is
        /// returned; if both are present, they are joined with a single space, error first.
        /// </summary>
        private static unsafe string GetErrorText(char* error, char* details)
        {
            if (null == error)
            {
                if (null == details)
                {
                    return "Unknown error";
                }
                else
                {
                    return new String(details);
                }
            }
            if (null == details)
            {
                return new String(error);
            }
            else
            {
                return String.Format("{0} {1}", new String(error), new String(details));
            }
        }
        
    }
    
    public static class Api
    {
        [Flags]
        public enum InitFlags : int
        {
            /// <summary>
            /// A zero value in a Flags enum, so it sets no bits.
            /// </summary>
            All = 0,
            Explorer = (1 << 0),
            Planner = (1 << 1),
            Analyst = (1 << 2),
            Administrator = (1 << 3),
            ClassEditor = (1 << 4),
            Viewer = (1 << 5),
            Microstation = (1 << 6),
            IDesktop = (1 << 7),
            Tools = (1 << 8),
            NoUi = (1 << 9),
            eWithLocalProvider = (1 << 10)
        }

        private static object initLock = new object();
        /// <summary>
        /// Guarded by initLock; set only after native initialization succeeds and cleared on
        /// unload.
        /// </summary>
        private static bool wasDmsInitialized = false;

        /// <summary>
        /// Unanchored, so any subkey name containing two digits, a dot and two digits matches, for
        /// example "10.00".
        /// </summary>
        static Regex VersionRegex = new Regex(@"\d{2}\.\d{2}", RegexOptions.Compiled);

        private static void UnloadEventHandler(object sender, EventArgs e)
        {
            lock (initLock)
            {
                if (wasDmsInitialized)
                {
                    // The flag is cleared first, so a later Initialize call will initialize the
                    // library again.
                    wasDmsInitialized = false;
                    aaApi_Uninitialize();
                }
            }
        }

        /// <summary>
        /// The version compared comes from bin\dmsgen.dll under each matching subkey's Path value,
        /// not from the subkey name. If two installations have file versions 8.11.9 and 10.0 and
        /// both meet the minimum, the one at 10.0 is returned. Subkeys that fail to open or read
        /// are skipped.
        /// </summary>
        private static string GetProjectWisePath(Version minVersion)
        {
            RegistryKey product = null;
            string install = null;
            string[] regPaths = new string[1] { @"SOFTWARE\Bentley\ProjectWise" };

            FileVersionInfo version = null;
            Version maxVersion = null;
            string maxVersionPath = null;

            foreach (string regPath in regPaths)
            {
                RegistryKey baseKey = Registry.LocalMachine.OpenSubKey(regPath);

                if (null == baseKey)
                {
                    continue;
                }

                string[] subKeyNames = baseKey.GetSubKeyNames();

                if (null == subKeyNames)
                {
                    continue;
                }

                for (int j = 0; j < subKeyNames.Length; j++)
                {
                    string subKeyName = subKeyNames[j];

                    if (VersionRegex.IsMatch(subKeyName))
                    {
                        try
                        {
                            product = baseKey.OpenSubKey(subKeyName);
                            if (null == product)
                                continue;
                            install = (string)product.GetValue("Path");
                            if (null == install)
                                continue;

                            string dmsgen = install + @"\bin\dmsgen.dll";
                            version = FileVersionInfo.GetVersionInfo(dmsgen);
                            Version pwVer = new Version(version.FileMajorPart, version.FileMinorPart, version.FileBuildPart, version.FilePrivatePart);
                            if (pwVer >= minVersion)
                            {
                                if (null == maxVersion || pwVer > maxVersion)
                                {
                                    maxVersionPath = install;
                                    maxVersion = pwVer;
                                }
                            }
                        }
                        catch (Exception)
                        {
                            // Ignore any exceptions; just try the next directory
                        }
                    }
                }
            }

            // Throws when no installation meets the minimum; otherwise the returned path is
            // non-null.
            if (null == maxVersionPath)
            {
                throw new Exception("Registry search could not find installation directory for a ProjectWise version matching minimum required version '" + minVersion + "'.\n" +
                                    "Make sure a ProjectWise version matching the above version is installed on this system.");
            }

            return maxVersionPath;
        }

        /// <summary>
        /// Only the first successful call has any effect, and flags passed to later calls are
        /// ignored. Because the flag is set only after success, a call that failed can be retried.
        /// </summary>
        public static void Initialize(InitFlags flags)
        {
            lock (initLock)
            {
                if (!wasDmsInitialized)
                {
                    unsafe
                    {
                        if (0 == aaApi_Initialize((uint)flags))
                        {
                            throw new PwException();
                        }
                    }
                    wasDmsInitialized = true;
                    // Reached only on the first successful initialization, so the unload handler
                    // is registered once.
                    AppDomain.CurrentDomain.DomainUnload += new EventHandler(UnloadEventHandler);
                }
            }
        }

        public static void Initialize()
        {
            Initialize(InitFlags.All);
        }

        public static void AppendPathToEnvironment()
        {
            // Version parses "08" as 8, so the minimum is 8.11.11.559.
            string appendPath = GetProjectWisePath(new Version("08.11.11.559"));
            if (appendPath != null)
            {
                appendPath = appendPath + @"\bin";
                aaApi_AppendPathToEnvironmentVariable(appendPath);
            }
        }

        /// <summary>
        /// A single shared instance, since only this assembly can construct Logging.
        /// </summary>
        public static Logging Log = new Logging();

    }

    public sealed class Logging
    {

        internal Logging()
        {
            // Only the framework can create one of these...
        }


        public String FileName
        {
            get
            {
                unsafe
                {
                    // A null native pointer is returned as null rather than as an empty string.
                    char* file = aaApi_GetErrorLogFile();
                    if (null == file)
                    {
                        return null;
                    }
                    else
                    {
                        return new String(file);
                    }
                }
            }
        }

        /// <summary>
        /// A non-zero native mode reads as enabled; the setter passes 1 or 0 and throws PwException
        /// when the native call returns zero.
        /// </summary>
        public bool CurrentThreadEnabled
        {
            get
            {
                unsafe
                {
                    return (0 != aaApi_GetWriteErrorLogMode());
                }
            }

            set
            {
                unsafe
                {
                    if (0 == aaApi_SetWriteErrorLogMode(value ? 1 : 0))
                    {
                        throw new PwException();
                    }
                }
            }
        }
    }
}
