// Stand-in for the WiX Burn engine (the native bundle engine, which cannot run here): its variables, its log, and one
// action's phases (detect, plan, apply), which it reports to the bootstrapper application the way Burn calls it back.
// What the machine holds (related bundles and MSI packages, approved executables) is told to it by its host.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

namespace WixInstallBAHost
{
    /// <summary>A product or bundle on the machine that is related to the bundle.</summary>
    public class RelatedProduct
    {
        public string Id { get; set; }          // package id (MSI) or bundle id
        public string ProductCode { get; set; }
        public Version Version { get; set; }
        public RelatedOperation Operation { get; set; }
    }

    /// <summary>
    /// Keeps Burn's engine state in memory: the host fills the public collections and sets
    /// Application, then runs Detect, Plan and Apply, each calling the application back in Burn's
    /// order, until Quit signals Quitted.
    /// </summary>
    public class BurnEngine : IBootstrapperEngine
    {
        const int S_OK = 0;
        const int E_NOTFOUND = unchecked((int)0x80070490);
        const int E_MOREDATA = unchecked((int)0x800700EA);

        /// <summary>
        /// Every variable is kept as text, so numeric and version values are converted on each get
        /// and set, and one set as a number can be read as a string; names are case-sensitive.
        /// </summary>
        public Dictionary<string, string> Variables { get; } = new Dictionary<string, string>();
        public List<RelatedProduct> RelatedBundles { get; } = new List<RelatedProduct>();
        /// <summary>
        /// Besides the per-package detect callbacks, its count is the package count given to
        /// OnDetectBegin, OnPlanBegin and GetPackageCount.
        /// </summary>
        public List<RelatedProduct> RelatedMsiPackages { get; } = new List<RelatedProduct>();
        /// <summary>
        /// Maps an approved executable's id to the path LaunchApprovedExe starts.
        /// </summary>
        public Dictionary<string, string> ApprovedExes { get; } = new Dictionary<string, string>();
        public List<string> LogLines { get; } = new List<string>();
        public IBootstrapperApplication Application { get; set; }
        public int? ExitCode { get; private set; }

        /// <summary>Set when the application has quit.</summary>
        public ManualResetEvent Quitted { get; } = new ManualResetEvent(false);

        /// <summary>
        /// Keeps one throwing callback from ending the phase: if OnDetectRelatedBundle throws for
        /// the first of two bundles, the second and OnDetectComplete are still reported.
        /// </summary>
        void Callback(string name, Action call)
        {
            // Burn gets a failing callback as a failed HRESULT: it logs it and goes on.
            try { call(); }
            catch (Exception ex) { Log(LogLevel.Error, name + " failed: " + ex); }
        }

        /// <summary>
        /// Reports the related bundles, then the related MSI packages, each in list order, between
        /// OnDetectBegin and an OnDetectComplete that always carries S_OK.
        /// </summary>
        public void Detect(IntPtr hwndParent)
        {
            Callback("OnDetectBegin", () => Application.OnDetectBegin(false, RelatedMsiPackages.Count));
            foreach (var bundle in RelatedBundles)
                Callback("OnDetectRelatedBundle", () => Application.OnDetectRelatedBundle(bundle.Id, RelationType.Upgrade, string.Empty, true, VersionToLong(bundle.Version), bundle.Operation));
            foreach (var package in RelatedMsiPackages)
                Callback("OnDetectRelatedMsiPackage", () => Application.OnDetectRelatedMsiPackage(package.Id, package.ProductCode, true, VersionToLong(package.Version), package.Operation));
            Callback("OnDetectComplete", () => Application.OnDetectComplete(S_OK));
        }

        /// <summary>
        /// The action is only logged; no package is planned.
        /// </summary>
        public void Plan(LaunchAction action)
        {
            Log(LogLevel.Standard, "Plan: " + action);
            Callback("OnPlanBegin", () => Application.OnPlanBegin(RelatedMsiPackages.Count));
            Callback("OnPlanComplete", () => Application.OnPlanComplete(S_OK));
        }

        /// <summary>
        /// Runs no packages and asks for no restart, so the machine is left as it was.
        /// </summary>
        public void Apply(IntPtr hwndParent)
        {
            Callback("OnApplyBegin", () => Application.OnApplyBegin());
            Callback("OnApplyComplete", () => Application.OnApplyComplete(S_OK, ApplyRestart.None));
        }

        /// <summary>
        /// Program.Run waits on Quitted, so an application that never calls Quit leaves the host
        /// waiting.
        /// </summary>
        public void Quit(int dwExitCode)
        {
            ExitCode = dwExitCode;
            Quitted.Set();
        }

        /// <summary>
        /// Blocks until the process exits; hwndParent and the wait-for-idle timeout are not used,
        /// and an exception from Process.Start, such as for a missing file, is not caught here.
        /// </summary>
        public void LaunchApprovedExe(IntPtr hwndParent, string wzApprovedExeForElevationId, string wzArguments, int dwWaitForInputIdleTimeout)
        {
            if (!ApprovedExes.TryGetValue(wzApprovedExeForElevationId, out var path))
            {
                // The application gets no completion callback for an unknown id.
                Log(LogLevel.Error, "Approved executable not found: " + wzApprovedExeForElevationId);
                return;
            }
            Log(LogLevel.Standard, "Launching approved executable " + path + " " + wzArguments);
            using (var process = Process.Start(new ProcessStartInfo(path, wzArguments) { UseShellExecute = false }))
            {
                process.WaitForExit();
                Callback("OnLaunchApprovedExeComplete", () => Application.OnLaunchApprovedExeComplete(S_OK, process.Id));
            }
        }

        /// <summary>
        /// The level appears only on the console; LogLines keeps the bare message.
        /// </summary>
        public void Log(LogLevel level, string wzMessage)
        {
            LogLines.Add(wzMessage);
            Console.WriteLine("[" + level + "] " + wzMessage);
        }

        /// <summary>
        /// Counts are in characters including the terminator: for the value "abc", a null buffer or
        /// a pcchValue of 3 returns E_MOREDATA with pcchValue 4, while 4 copies the three
        /// characters and the terminator as UTF-16 and sets pcchValue to 3. A missing variable
        /// leaves pcchValue alone.
        /// </summary>
        public int GetVariableString(string wzVariable, IntPtr wzValue, ref int pcchValue)
        {
            if (!Variables.TryGetValue(wzVariable, out var value)) return E_NOTFOUND;
            if (wzValue == IntPtr.Zero || pcchValue <= value.Length)
            {
                pcchValue = value.Length + 1;
                return E_MOREDATA;
            }
            var chars = (value + "\0").ToCharArray();
            Marshal.Copy(chars, 0, wzValue, chars.Length);
            pcchValue = value.Length;
            return S_OK;
        }

        /// <summary>
        /// A null pointer removes the variable; otherwise the null-terminated UTF-16 text replaces
        /// any value.
        /// </summary>
        public void SetVariableString(string wzVariable, IntPtr wzValue)
        {
            if (wzValue == IntPtr.Zero) Variables.Remove(wzVariable);
            else Variables[wzVariable] = Marshal.PtrToStringUni(wzValue);
        }

        /// <summary>
        /// A missing variable and text that is not a whole number, such as "1.2", both give
        /// E_NOTFOUND and 0.
        /// </summary>
        public int GetVariableNumeric(string wzVariable, out long pllValue)
        {
            pllValue = 0;
            return Variables.TryGetValue(wzVariable, out var value) && long.TryParse(value, out pllValue) ? S_OK : E_NOTFOUND;
        }

        public void SetVariableNumeric(string wzVariable, long llValue) => Variables[wzVariable] = llValue.ToString();

        /// <summary>
        /// The text must parse as a Version of two to four parts, so "5" gives E_NOTFOUND.
        /// </summary>
        public int GetVariableVersion(string wzVariable, out long pqwValue)
        {
            pqwValue = 0;
            if (!Variables.TryGetValue(wzVariable, out var value) || !Version.TryParse(value, out var version)) return E_NOTFOUND;
            pqwValue = VersionToLong(version);
            return S_OK;
        }

        public void SetVariableVersion(string wzVariable, long qwValue)
        {
            Variables[wzVariable] = string.Join(".", qwValue >> 48 & 0xFFFF, qwValue >> 32 & 0xFFFF, qwValue >> 16 & 0xFFFF, qwValue & 0xFFFF);
        }

        /// <summary>Replaces each [Variable] with its value (an unknown variable gives an empty string).</summary>
        public int FormatString(string wzIn, StringBuilder wzOut, ref int pcchOut)
        {
            // Replaced text is not scanned again: with A set to 1, "[A]x" gives "1x" and "[[A]]"
            // gives "[1]"; null input formats as empty.
            var formatted = Regex.Replace(wzIn ?? string.Empty, @"\[([^\[\]]+)\]", m => Variables.TryGetValue(m.Groups[1].Value, out var v) ? v : string.Empty);
            // As in GetVariableString, too small a count becomes the length plus one and wzOut is
            // left unchanged.
            if (pcchOut <= formatted.Length)
            {
                pcchOut = formatted.Length + 1;
                return E_MOREDATA;
            }
            wzOut.Clear().Append(formatted);
            pcchOut = formatted.Length;
            return S_OK;
        }

        public int EscapeString(string wzIn, StringBuilder wzOut, ref int pcchOut) => throw new NotSupportedException();
        public void EvaluateCondition(string wzCondition, out bool pf) => throw new NotSupportedException();
        public void GetPackageCount(out int pcPackages) => pcPackages = RelatedMsiPackages.Count;
        public void SendEmbeddedError(int dwErrorCode, string wzMessage, int dwUIHint, out int pnResult) => throw new NotSupportedException();
        public void SendEmbeddedProgress(int dwProgressPercentage, int dwOverallProgressPercentage, out int pnResult) => throw new NotSupportedException();
        public void SetUpdate(string wzLocalSource, string wzDownloadSource, long qwValue, UpdateHashType hashType, byte[] rgbHash, int cbHash) => throw new NotSupportedException();
        public void SetLocalSource(string wzPackageOrContainerId, string wzPayloadId, string wzPath) => throw new NotSupportedException();
        public void SetDownloadSource(string wzPackageOrContainerId, string wzPayloadId, string wzUrl, string wzUser, string wzPassword) => throw new NotSupportedException();
        public void CloseSplashScreen() { }
        public int Elevate(IntPtr hwndParent) => S_OK;

        static long VersionToLong(Version version)
        {
            // Packs each part into 16 bits, major highest; parts a Version leaves undefined (-1)
            // count as 0, so 1.2 gives 0x0001000200000000.
            return (long)version.Major << 48 | (long)Math.Max(version.Minor, 0) << 32 | (long)Math.Max(version.Build, 0) << 16 | (long)Math.Max(version.Revision, 0);
        }
    }
}
