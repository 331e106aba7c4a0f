/*
 * Adds three things to the version 8 save-dialog handling for version 9 and later. It uses
 * different path control ids, with a combo box as a fallback. A properties-window hook greys out
 * the profile controls. Profile registry values are switched off in Preprocess and put back in
 * Cleanup. Preprocess and Cleanup both call the base versions, which create and later remove the
 * temporary publish folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class NovaPdf9LocationHook : NovaPdf8LocationHook
    {
        /// <summary>
        /// Goes through the protected constructor so that the version 9 ids and the properties hook
        /// are set up.
        /// </summary>
        public NovaPdf9LocationHook() : this(PrinterName)
        {
        }

        /// <summary>
        /// Relative to HKEY_CURRENT_USER. Subclass constructors overwrite it, and this works
        /// because field initializers run before any constructor body.
        /// </summary>
        protected string _driverSettingsPath = @"Software\Softland\novaPDF 9\nPdf9_Softland\novaPDF 9";

        private const string activeProfileKey = "ActiveProfileGUID";
        /// <summary>
        /// Filled by Preprocess only when the registry value exists, and written back by Cleanup.
        /// </summary>
        private string _oldActiveProfile = "";
        private const string showSelectProfileDialogKey = "ShowSelectProfileDialog";
        private string _oldShowSelectProfileDlg = "0";

        const int NovaPdf9_Path = 1225;            // IDC_PDFPATH_EDIT
        const int NovaPdf9_Path_Combo = 1207;      // IDC_PATH_EDIT_COMBO
        /// <summary>
        /// The ids must be replaced before _probeIds is rebuilt. Otherwise the list would still
        /// contain the version 8 path id.
        /// </summary>
        protected NovaPdf9LocationHook(string printerName) : base(printerName)
        {
            PdfReportWriter_Path = NovaPdf9_Path;
            PdfReportWriter_Path_Combo = NovaPdf9_Path_Combo;
            _probeIds = new List<int>()
            {
                PdfReportWriter_Path, PdfReportWriter_OK, PdfReportWriter_OpenSheet
            };

            PropertiesHook = new NovaPdf9PropertiesHook();
        }

        public new static string PrinterName
        {
            get
            {
                return GetPrinterName("9");
            }
        }

        #region hook to disable user input

        /// <summary>
        /// Window-procedure hook for the printer properties window. On each tick of the base hook's
        /// timer, it waits for the child dialog that has all five profile controls.
        /// </summary>
        private class NovaPdf9PropertiesHook : PrintPropertiesHook
        {
            const int UseDefaultSettingsBtn = 1134;
            const int UseProfileBtn = 1135;
            const int ProfilesCmb = 1243;
            const int ShowSelectProfilesCb = 1107;
            const int ManageProfilesBtn = 1099;

            /// <summary>
            /// All other messages, and timers with a different id, go straight to the original
            /// window procedure.
            /// </summary>
            public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
            {
                //WM_TIMER
                if (Win32.WM_TIMER == msg && TimerId == wParam)
                {
                    // Runs the original handler first, so the dialog gets its tick before the
                    // controls are looked up.
                    IntPtr orig = OrigWndProc(hWnd, msg, wParam, lParam);

                    IntPtr jobProperties =
                        Win32.GetChildWindows(hWnd).FirstOrDefault(c => Win32.IsDialog(c));

                    // A missing dialog or control returns early and leaves the timer running, so
                    // the lookup is tried again on the next tick.
                    if (IntPtr.Zero == jobProperties)
                    {
                        return orig;
                    }

                    IntPtr useDefaultSettingsBtn = Win32.GetDlgItem(jobProperties, UseDefaultSettingsBtn);
                    if (IntPtr.Zero == useDefaultSettingsBtn)
                    {
                        return orig;
                    }

                    IntPtr useProfileBtn = Win32.GetDlgItem(jobProperties, UseProfileBtn);
                    if (IntPtr.Zero == useProfileBtn)
                    {
                        return orig;
                    }

                    IntPtr profilesCmb = Win32.GetDlgItem(jobProperties, ProfilesCmb);
                    if (IntPtr.Zero == profilesCmb)
                    {
                        return orig;
                    }

                    IntPtr showSelectProfiles = Win32.GetDlgItem(jobProperties, ShowSelectProfilesCb);
                    if (IntPtr.Zero == showSelectProfiles)
                    {
                        return orig;
                    }

                    IntPtr manageProfilesBtn = Win32.GetDlgItem(jobProperties, ManageProfilesBtn);
                    if (IntPtr.Zero == manageProfilesBtn)
                    {
                        return orig;
                    }

                    // disable user input elements

                    Win32.EnableWindow(useDefaultSettingsBtn, false);
                    Win32.EnableWindow(useProfileBtn, false);
                    Win32.EnableWindow(profilesCmb, false);
                    Win32.EnableWindow(showSelectProfiles, false);
                    Win32.EnableWindow(manageProfilesBtn, false);

                    // Runs only after every control was found and disabled. The timer is stopped
                    // and the hook detached, so the controls are disabled once.
                    Win32.KillTimer(hWnd, TimerId);
                    Detach(hWnd);

                    return orig;
                }

                return OrigWndProc(hWnd, msg, wParam, lParam);
            }
        }

        #endregion

        #region Reset profiles settings

        /// <summary>
        /// Blanks the active profile and sets the select-profile flag to "0", saving the old values
        /// first. Only values that already exist are changed. The (string) casts expect string
        /// registry values. base.Preprocess then creates the temporary publish folder.
        /// </summary>
        public override void Preprocess()
        {
            using (new PwdiProjectPresentation.ScopesLogger())
            {
                RegistryKey activePrintersKey = Registry.CurrentUser.OpenSubKey(_driverSettingsPath, true);
                if (null != activePrintersKey)
                {
                    // clear active profile setting cause it forces to use profile settings to publish file
                    if (null != activePrintersKey.GetValue(activeProfileKey))
                    {
                        _oldActiveProfile = (string) activePrintersKey.GetValue(activeProfileKey);
                        activePrintersKey.SetValue(activeProfileKey, "");
                    }
                    //do not show "Select profile" dialog
                    if (null != activePrintersKey.GetValue(showSelectProfileDialogKey))
                    {
                        _oldShowSelectProfileDlg = (string) activePrintersKey.GetValue(showSelectProfileDialogKey);
                        activePrintersKey.SetValue(showSelectProfileDialogKey, "0");
                    }

                    activePrintersKey.Close();
                }
                base.Preprocess();
            }
        }

        /// <summary>
        /// Writes back only the values that still exist. If a value was missing during Preprocess
        /// but exists now, the field's initial default is written instead. base.Cleanup runs last
        /// and deletes the output files and the folder.
        /// </summary>
        protected override void Cleanup()
        {
            using (new PwdiProjectPresentation.ScopesLogger())
            {
                RegistryKey activePrintersKey = Registry.CurrentUser.OpenSubKey(_driverSettingsPath, true);
                if (null != activePrintersKey)
                {
                    // restore active profile setting cause it forces to use profile settings to publish file
                    if (null != activePrintersKey.GetValue(activeProfileKey))
                        activePrintersKey.SetValue(activeProfileKey, _oldActiveProfile);

                    //restore show "Select profile" dialog
                    if (null != activePrintersKey.GetValue(showSelectProfileDialogKey))
                        activePrintersKey.SetValue(showSelectProfileDialogKey, _oldShowSelectProfileDlg);

                    activePrintersKey.Close();
                }
                base.Cleanup();
            }
        }

        #endregion
    }
}
