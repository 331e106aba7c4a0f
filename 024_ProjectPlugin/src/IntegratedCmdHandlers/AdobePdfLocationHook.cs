using System;
using System.IO;
using System.Linq;
using System.Windows;
using DmsApi.Interfaces;
using Microsoft.Win32;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.IntegratedCmdHandlers
{
	internal class AdobePdfLocationHook : PrintOutputHookBase
	{
		private const int Idok = 1;
		private const uint WmChar = 0x0102;
		static string _adobeVersion = "";
		int _oldOutputFolderIndex;
		int _newOutputFolderIndex;

		const string driverSettingsPath = @"Printers\DevModePerUser";
		const string defaultProfile = @".DEFAULT\";
		const string distillerPath = @"Software\Adobe\Acrobat Distiller\";
		const string outputFolderName = "AdobePDFOutputFolder";

		const int knownDataLengthWin7 = 1680; // Win7 x32 + VS+Paperport 7 printers
		const int knownDataLength = 1712; // Win7 x64 + VS+Paperport 7 printers

		const int openInViewerOffsetWin7 = 1136;
		const int openInViewerOffset = 1168;

		const int promptForFileNameOffsetWin7 = 1140;
		const int promptForFileNameOffset = 1172;
		int _oldOpenInViewer = 1;
		int _oldPromptForFileName = 1;
		string _temporaryPublishFolder;

		public override string OutputDocExt => ".pdf";

		public AdobePdfLocationHook() : base(PrinterName)
		{
		}

		public static string PrinterName
		{
			get
			{
				string adobeDefaultPrinter = "";
				RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\Adobe PDF\DsSpooler");
				if (key == null)
					return adobeDefaultPrinter;

				// Adobe driver may have been installed from the Adobe site or XPS, so the driver name may defer
				if ("Adobe PDF Converter".ToLower() == key.GetValue("driverName").ToString().ToLower())
				{
					adobeDefaultPrinter = (string) key.GetValue("printerName");
				}

				key.Close();

                // Get the Adobe version number(s) while on 64-bit hardware
				key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Adobe\Acrobat Distiller");
				if ((key == null) || (key.SubKeyCount == 0))
				{
					if (key != null)
						key.Close();
					
                    // If we reached here then we're either a 32-bit machine or the Adobe Printer was installed for 64-bit apps whereas
					// we're running in 32-bit mode.  We need access to the registry in the 32-bit virtualization in order to publish in this
					// scenario.
					RegistryKey baseKey32bit = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32);
					if (baseKey32bit == null)
						return "";
					key = baseKey32bit.OpenSubKey(@"SOFTWARE\Adobe\Acrobat Distiller");
					if ((key == null) || (key.SubKeyCount == 0))
					{
						if (key != null)
							key.Close();

						baseKey32bit.Close();
						return "";
					}
					baseKey32bit.Close();
				}

				// At this point we know Adobe PDF is installed so the key/value pairs will exist
				_adobeVersion = key.GetSubKeyNames()[0];

                // It's possible that the version number can be empty if the user installs Reader instead of Acrobat.  In this case,
                // publish will fail as if Adobe Pdf Printer is not installed.
                if (String.IsNullOrEmpty(_adobeVersion))
                    adobeDefaultPrinter = "";

				key.Close();
				return adobeDefaultPrinter;
			}
		}

		public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
		{
			if ((msg == Win32.WM_TIMER) && (wParam == TimerId))
			{
				IntPtr retVal = base.NewWndProc(hWnd, msg, wParam, lParam);

				if (SetFileName(hWnd))
				{
					base.Detach(hWnd);
				}

			    return retVal;
			}
			else
				return base.NewWndProc(hWnd, msg, wParam, lParam);
			
		}

		bool SetFileName(IntPtr hWnd)
        {
            using (new ScopesLogger())
            {
                IntPtr pathCombo = GetPathCombo(hWnd);
                if (pathCombo == IntPtr.Zero)
                    return false;
                var destFile = Win32.GetWindowText(pathCombo, Win32.MaxPath);
                var fileName = Path.GetFileName(destFile);
                if (string.IsNullOrEmpty(destFile) || string.IsNullOrEmpty(fileName))
                    return false;
                
                Dms.Provider.WriteDebug("Default filename is:" + fileName);

                // Combine integrator folder with user's original chosen filename
                var myFile = Path.Combine(DestinationFolderPath, fileName);
                myFile = Path.GetFullPath(myFile);

                // Remove any "pdf" extension the user added previously since now it may be incorrect
                var extension = Path.GetExtension(myFile);
                if (extension == null || extension.ToLower() != ".pdf")
                    myFile += ".pdf";

                // This textbox always has ".pdf" extension specified - otherwise publish will stall
                Win32.SetWindowText(pathCombo, myFile);
                Win32.SendMessage(pathCombo, WmChar, new IntPtr(32), IntPtr.Zero);
                Dms.Provider.WriteDebug("Filename to setup is:" + myFile);

                CurrentDocumentPath = myFile;
                
                // If the file already exists, we need to move it to avoid a prompt
                if (File.Exists(myFile))
                {
                    Dms.Provider.WriteDebug("Deleting existing file:" + myFile);
                    try
                    {
                        File.Delete(myFile);
                    }
                    catch (IOException)
                    {
                        Dms.Provider.WriteDebug("Failed to delete:" + myFile);
                        Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(2), IntPtr.Zero);
                        Ump.Provider.MsgBox(String.Format(LocalizedStrings.AdobePdfLocationHook_SetFileName_Destination_document___0___is_locked, myFile), LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return true;
                    }
                }

                Win32.PostMessage(hWnd, Win32.WM_COMMAND, new IntPtr(Idok), IntPtr.Zero);
                return true;
            }
		}

		private IntPtr GetPathCombo(IntPtr hWnd)
		{
            var dui = Win32.GetChildWindows(hWnd).Where(wnd => Win32.GetClassName(wnd) == "DUIViewWndClassName").ToList();
		    if (!dui.Any())
		        return IntPtr.Zero;
            var combo = Win32.GetChildWindows(dui.First()).Where(wnd => Win32.GetClassName(wnd) == "ComboBox").ToList();
            if (!combo.Any())
                return IntPtr.Zero;
            return combo.First();
		}

		public override void ProcessWindow(IntPtr hWnd)
		{
		    if (base.IsAttached)
		        return;
            if (!Win32.IsDialog(hWnd))
                return;
            IntPtr pathCombo = GetPathCombo(hWnd);
            if (pathCombo == IntPtr.Zero)
                return;
            if (Win32.GetWindowText(pathCombo, Win32.MaxPath) == "")
            {
                base.Attach(hWnd);
                Win32.MakeTransparent(hWnd);

                // Adobe always displays filename in combo box after timeout. We need to change it.
                Win32.SetTimer(hWnd, TimerId, 1000u, null);
            }
            else
            {
                SetFileName(hWnd);
            }
        }

		public static void Initialize()
		{
			using (RegistryKey adobeOutputFolderKey = Registry.CurrentUser.OpenSubKey(distillerPath + _adobeVersion + @"\" + outputFolderName, true))
			{
				// If the key doesn't exist or is somehow corrupt, at least ensure that we can open the subkey and attempt to rebuild it up to 1 depth.
				try
				{
					if (adobeOutputFolderKey == null)
					{
						// This code works even if the current user has no admin rights
                        using (RegistryKey adobeKey = Registry.CurrentUser.OpenSubKey(distillerPath + _adobeVersion, true))
                        {
                            if (adobeKey == null)
                                return;
                            using (RegistryKey outputFolderKey = adobeKey.CreateSubKey(outputFolderName))
                            {
                                if (outputFolderKey == null)
                                {
                                    Dms.Provider.WriteError("Cannot create AdobePDFOutputFolder for Adobe PDF");
                                    return;
                                }

                                // Set default values to % temp folder...
                                outputFolderKey.SetValue("1", Path.GetTempPath());
                                // ...and set 1 as a current folder index
                                outputFolderKey.SetValue(null, "1");
                            }
                        }
					}
				}
				catch
				{
                    Dms.Provider.WriteError("Cannot create AdobePDFOutputFolder for Adobe PDF");
				}
			}
		}

		public override void Preprocess()
		{
            using (new ScopesLogger())
            {
                base.Preprocess();

                try
                {
                    _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                    if (!Directory.Exists(_temporaryPublishFolder))
                    {
                        Directory.CreateDirectory(_temporaryPublishFolder);
                    }
                    PostponedCheckinFolder = _temporaryPublishFolder;
                }
                catch
                {
                    Dms.Provider.WriteWarning("Failed to create temporary folder for publishing: " + _temporaryPublishFolder);
                }

                using (RegistryKey driverSettingsKey = Registry.CurrentUser.OpenSubKey(driverSettingsPath, true))
                {
                    if (driverSettingsKey == null)
                        return;

                    RegistryKey adobeOutputFolderKey = Registry.CurrentUser.OpenSubKey(distillerPath + _adobeVersion + @"\" + outputFolderName, true);
                    try
                    {
                        if (adobeOutputFolderKey == null)
                        {
                            // This code works even if the current user has no admin rights
                            using (RegistryKey adobeKey = Registry.CurrentUser.OpenSubKey(distillerPath + _adobeVersion, true))
                            {
                                if (adobeKey == null)
                                    return;
                                adobeOutputFolderKey = adobeKey.CreateSubKey(outputFolderName);
                                if (adobeOutputFolderKey == null)
                                    return;
                            }
                        }

                        // Test the current user first since installation of Pdf Printer puts an initial value there
                        byte[] driverSettings = (byte[]) driverSettingsKey.GetValue(PrinterName);
                        if (driverSettings == null)
                        {
                            // And then - the "default profile" - in case current user hasn't set it
                            RegistryKey defaultProfileKey = Registry.Users.OpenSubKey(defaultProfile + driverSettingsPath, false);
                            if (defaultProfileKey != null)
                            {
                                driverSettings = (byte[]) defaultProfileKey.GetValue(PrinterName);
                                defaultProfileKey.Close();
                            }
                        }
                        if (driverSettings != null) // May still be null in the case where Pdf printer has never been used by any user
                        {
                            if (knownDataLength == driverSettings.Length || knownDataLengthWin7 == driverSettings.Length)
                            {
                                int openInViewerOffset2Use = knownDataLength == driverSettings.Length ? openInViewerOffset : openInViewerOffsetWin7;
                                int promptForFileNameOffset2Use = knownDataLength == driverSettings.Length ? promptForFileNameOffset : promptForFileNameOffsetWin7;

                                _oldOpenInViewer = driverSettings[openInViewerOffset2Use];
                                _oldPromptForFileName = driverSettings[promptForFileNameOffset2Use];

                                driverSettings[openInViewerOffset2Use] = 0;
                                driverSettings[promptForFileNameOffset2Use] = 0;
                                driverSettingsKey.SetValue(PrinterName, driverSettings);
                            }
                        }

                        // Get the current folder index
                        var idx = Convert.ToInt32(adobeOutputFolderKey.GetValue(null));
                        _oldOutputFolderIndex = idx;
                        // If the current folder index is below 2, register the publish folder under a new index
                        if (idx < 2)
                        {
                            _newOutputFolderIndex = adobeOutputFolderKey.ValueCount + 1;
                            idx = _newOutputFolderIndex;
                            // Put the new folder in the output path folder
                            adobeOutputFolderKey.SetValue(_newOutputFolderIndex.ToString(), PostponedCheckinFolder);
                            adobeOutputFolderKey.SetValue(null, _newOutputFolderIndex);
                        }

                        // Now get the current folder based on the current index
                        PostponedCheckinFolder = adobeOutputFolderKey.GetValue(idx.ToString()).ToString();
                        // If the folder doesn't exist then create it
                        if (!Directory.Exists(PostponedCheckinFolder))
                            Directory.CreateDirectory(PostponedCheckinFolder);
                    }
                    catch
                    {
                        return;
                    }
    		        finally
		            {
                        if (adobeOutputFolderKey != null)
                            adobeOutputFolderKey.Close();
		            }
                }
            }
        }

		protected override void Cleanup()
        {
            using (new ScopesLogger())
            {
                try
                {
                    foreach (var file in ViewsToPrint.Keys)
                    {
                        if (File.Exists(file))
                        {
                            File.Delete(file);
                        }
                    }

                    if (Directory.Exists(_temporaryPublishFolder))
                    {
                        Directory.Delete(_temporaryPublishFolder);
                    }
                }
                catch
                {
                    Dms.Provider.WriteDebug("Failed to cleanup temporary folder used for publishing: " + _temporaryPublishFolder);
                }

                base.Cleanup();

                RegistryKey driverSettingsKey = Registry.CurrentUser.OpenSubKey(driverSettingsPath, true);
                if (driverSettingsKey == null)
                    return;
                RegistryKey adobeOutputFolderKey = Registry.CurrentUser.OpenSubKey(distillerPath + _adobeVersion + @"\" + outputFolderName, true);
                if (adobeOutputFolderKey == null)
                {
                    driverSettingsKey.Close();
                    return;
                }
                try
                {
                    byte[] driverSettings = (byte[]) driverSettingsKey.GetValue(PrinterName);
                    if (driverSettings != null)
                    {
                        if (knownDataLength == driverSettings.Length || knownDataLengthWin7 == driverSettings.Length)
                        {
                            int openInViewerOffset2Use = knownDataLength == driverSettings.Length ? openInViewerOffset : openInViewerOffsetWin7;
                            int promptForFileNameOffset2Use = knownDataLength == driverSettings.Length ? promptForFileNameOffset : promptForFileNameOffsetWin7;

                            driverSettings[openInViewerOffset2Use] = (byte)_oldOpenInViewer;
                            driverSettings[promptForFileNameOffset2Use] = (byte)_oldPromptForFileName;
                            driverSettingsKey.SetValue(PrinterName, driverSettings);
                        }
                    }

                    // Set the current folder index back to the old value
                    adobeOutputFolderKey.SetValue(null, _oldOutputFolderIndex);
                    // If we had to create a new index, delete it
                    if (_newOutputFolderIndex > 0)
                    {
                        adobeOutputFolderKey.DeleteValue(_newOutputFolderIndex.ToString());

                        // Now delete the temp folder
                        if (Directory.Exists(PostponedCheckinFolder))
                        {
                            DirectoryInfo di = new DirectoryInfo(PostponedCheckinFolder);
                            foreach (FileInfo f in di.GetFiles())
                            {
                                if (f.Exists)
                                    f.Delete();
                            }
                            Directory.Delete(PostponedCheckinFolder);
                        }
                    }
                }
                catch
                {
                    return;
                }
                finally
                {                    
                    driverSettingsKey.Close();
                    adobeOutputFolderKey.Close();
                }
            }
        }
	}
}
