using System;
using System.IO;
using System.Windows;
using System.Linq;
using DmsApi.Interfaces;
using Microsoft.Win32;
using ProjectPlugin.Resources;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class FoxitPdfLocationHook : PrintOutputHookBase
    {
        private string _temporaryPublishFolder;

        public FoxitPdfLocationHook()
            :base(PrinterName)
        {
            // the Postprocess will not be called unless the file is unlocked
            // the manager cannot unlock it, because the driver cannot unlock the checked out file
            // see also SetFileName
            NeedsUnlockedFile = false;
        }
        public static string PrinterName
        {
            get
            {
                string printerName = "";
                using (var printers = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers"))
                {
                    if (null == printers)
                        return printerName;
                    foreach (string printerKeyName in printers.GetSubKeyNames())
                    {
                        using (var dsSpooler = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + printerKeyName + @"\DsSpooler"))
                        {
                            if (null == dsSpooler)
                                continue;
                            var value = dsSpooler.GetValue("driverName");
                            if (null == value)
                                continue;
                            if ("Foxit Reader PDF Printer Driver".ToLower()==value.ToString().ToLower())
                            {
                                printerName= (string)dsSpooler.GetValue("printerName");
                                break;
                            }
                        }
                    }
                    printers.Close();
                    return printerName;
                }
            }
        }

        public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            if (msg == Win32.WM_TIMER && wParam == TimerId)
            {
                // Timer can be set from other places as well. So need to check the window we need to deal with here.

                var retVal = base.NewWndProc(hWnd, msg, wParam, lParam);

                if (SetFileName(hWnd))
                    Detach(hWnd);
                return retVal;
            }
            else
            {
                return base.NewWndProc(hWnd, msg, wParam, lParam);
            }
        }

        private bool SetFileName(IntPtr hWnd)
        {
            using (new ScopesLogger())
            {
            var comboBoxHandle = GetPathCombo(hWnd);
            if (comboBoxHandle == IntPtr.Zero)
                return false;

            // Proper default value: "File Path Name:  April 2015 pdf design\\April 2015 pdf design.pdf\r\n" where \r\n are two chars. DUIViewWndClassName is a weird key. There are two of these and the first
            // has a strange text - something about mouse, which is a custom modal dialog for selecting the folder. The second has proper text.
            string filePathName = Win32.GetWindowText(comboBoxHandle, 260);

            string fileName = Path.GetFileName(filePathName);
            if (string.IsNullOrEmpty(filePathName) || string.IsNullOrEmpty(fileName))
                return false;

            Dms.Provider.WriteDebug("Default filename is:"+fileName);

            var newFileName = Path.Combine(DestinationFolderPath, fileName);
            newFileName = Path.GetFullPath(newFileName);

            var name = Path.GetExtension(newFileName);
            if (null == name || name.ToLower() != ".pdf")
                newFileName += ".pdf";
            Win32.SetWindowText(comboBoxHandle, newFileName);
            // paranoically walk through pretty every event down the loop.
            // WM_CHAR with a space character
            Win32.SendMessage(comboBoxHandle, 258u, new IntPtr(32), IntPtr.Zero);

            Dms.Provider.WriteDebug("Filename to setup is:"+ newFileName);
            CurrentDocumentPath = newFileName;
            if (File.Exists(newFileName))
            {
                Dms.Provider.WriteDebug("Deleting existing file:" + newFileName);
                try
                {
                    File.Delete(newFileName);
                }
                catch (IOException)
                {
                    Dms.Provider.WriteDebug("Failed to delete:" + newFileName);
                    // IDCANCEL
                    Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(2), IntPtr.Zero);
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.AdobePdfLocationHook_SetFileName_Destination_document___0___is_locked,newFileName), LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return true;
                }
            }
            // IDOK
            Win32.PostMessage(hWnd, Win32.WM_COMMAND, new IntPtr(1), IntPtr.Zero);

            return true;
            }
        }

        public override void  ProcessWindow(IntPtr hWnd)
        {
            if (IsAttached)
                return;

            if (!Win32.IsDialog(hWnd))
                return;

            var comboBoxHandle = GetPathCombo(hWnd);
            if (comboBoxHandle == IntPtr.Zero)
                return;

            string filePathName = Win32.GetWindowText(comboBoxHandle, 260);

            if (filePathName == "")
            {
                // the dlg window is ready at this point.
                // this must be done from within the dialog window
                // Hook the dialog and timer when its timer is off
                Attach(hWnd);
                Win32.MakeTransparent(hWnd);
                Win32.SetTimer(hWnd, TimerId, 1000u, null);
            }
            else
            {
                SetFileName(hWnd);

            }
        }

        private IntPtr GetPathCombo(IntPtr hWnd)
        {
            var children = Win32.GetChildWindows(hWnd).Where(wnd => Win32.GetClassName(wnd) == @"DUIViewWndClassName").ToList();
            if (!children.Any())
                return IntPtr.Zero;

            var childrenRelative = Win32.GetChildWindows(children.First()).Where(wnd => Win32.GetClassName(wnd) == @"ComboBox").ToList();
            if (!childrenRelative.Any())
                return IntPtr.Zero;

            return childrenRelative.First();
        }
        public override void Preprocess()
        {
            using (new ScopesLogger())
            {
                _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                PostponedCheckinFolder = _temporaryPublishFolder;
                try
                {
                    if (!Directory.Exists(PostponedCheckinFolder))
                        Directory.CreateDirectory(PostponedCheckinFolder);
                }
                catch { }

                base.Preprocess();
            }
        }

        protected override void Cleanup()
        {
            using (new ScopesLogger())
            {
                try
                {
                    foreach (var viewfile in ViewsToPrint.Keys)
                        if (File.Exists(viewfile))
                            File.Delete(viewfile);

                    if (Directory.Exists(PostponedCheckinFolder))
                        Directory.Delete(PostponedCheckinFolder);
                }
                catch { }

                base.Cleanup();
            }
        }
    }

}
