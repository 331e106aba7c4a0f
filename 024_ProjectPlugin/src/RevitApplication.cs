/*
 * Hooks the plugin into Revit as an external application. On startup it finds the Bentley Connect
 * client install, registers an assembly resolver, builds the inner Application from Revit's main
 * window handle, records the Windows culture, stops a child RevitWorker process and then forwards
 * startup. The resolver loads plugin, resource and third-party assemblies from this assembly's
 * folder or its parent, picking culture subfolders for satellite resources unless the culture is
 * "en". ConnectEnvironment reads a region code, preferring the Connect client config file over the
 * registry. Shutdown forwards to the inner Application and removes the resolver.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using System.Xml;

using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;

using Microsoft.Win32;

using ProjectPlugin.Utils;

namespace ProjectPlugin
{
	/// <summary>
	/// Revit attributes select manual transactions and regeneration, and no command data in
	/// journals.
	/// </summary>
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	[Journaling(JournalingMode.NoCommandData)]
	internal class RevitApplication : IExternalApplication, IDisposable
	{
		private Application _app;

		private string _currentCultureName;

		/// <summary>
		/// Folder holding this executing assembly; the resolver's paths use it or its parent folder
		/// as root.
		/// </summary>
		public static string AssemblyDirectory => Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

		private void InitCulture()
		{
			// Stores the Windows culture code that the resource branches of
			// CurrentDomain_AssemblyResolve compare with "en" and use as a subfolder name.
			_currentCultureName = Dms.Provider.CurrentWinCultureCode;
		}

		/// <summary>
		/// Connect client install folder, left null when the registry key or its Location value is
		/// missing; read by BuddiCodeCfgVal and by the Azure storage branch of the resolver.
		/// </summary>
		private static string connectClientInstall;

		private void FindConnectClientInstall()
		{
			using var connectKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Bentley\BentleyDesktopClient\Install");
			if(connectKey != null)
			{
				connectClientInstall = connectKey.GetValue("Location") as string;
			}
		}

		/// <summary>
		/// Region code from the Connect client config file or, when that yields nothing, from the
		/// registry; null when neither source has a parsable integer.
		/// </summary>
		internal static int? ConnectEnvironment => BuddiCodeCfgVal ?? BuddiCodeRegVal;

		/// <summary>
		/// Returns the named string value under keyPath parsed as an int, or null when the root is
		/// null, the key or value is missing or empty, the text is not an integer (for example
		/// "abc") or any exception occurs.
		/// </summary>
		private static int? GetNumericRegValue(Microsoft.Win32.RegistryKey rootKey, string keyPath, string keyName)
		{
			if (rootKey != null)
			{
				try
				{
					using var buddiKey = rootKey.OpenSubKey(keyPath);
					if (buddiKey == null)
					{
						return null;
					}

					var buddiValString = buddiKey.GetValue(keyName) as string;
					if (string.IsNullOrEmpty(buddiValString))
					{
						return null;
					}

					if (int.TryParse(buddiValString, out int buddiVal))
					{
						return buddiVal;
					}
				}
				catch
				{
				}
			}
			return null;
		}

		private static int? BuddiCodeRegVal
		{
			get
			{
				// The current user's value wins; the machine-wide key is read only when the user
				// one yields null.
				var res = GetNumericRegValue(Registry.CurrentUser, @"Software\Bentley", "BuddiRegionCode");
				return res ?? GetNumericRegValue(Registry.LocalMachine, @"SOFTWARE\Bentley", "BuddiRegionCode");
			}
		}

		private static int? BuddiCodeCfgVal
		{
			get
			{
				try
				{
					// Depends on FindConnectClientInstall having run first; without it the config
					// file is never read.
					if (string.IsNullOrEmpty(connectClientInstall))
					{
						return null;
					}

					var navSettingsFilePath = Path.Combine(connectClientInstall, "Bentley.Connect.Client.exe.config");
					if (!File.Exists(navSettingsFilePath))
					{
						return null;
					}

					var navSettingsFile = new XmlDocument();
					navSettingsFile.Load(navSettingsFilePath);

					var appSettingsXmlNode = navSettingsFile.SelectSingleNode("//appSettings");
					if (appSettingsXmlNode == null)
					{
						return null;
					}
					// Looks for an add element whose key is BUDDI_REGION_CODE and parses its value
					// attribute, so value="7" returns 7.
					var buddiRegionCodeAppSetting = (XmlElement)appSettingsXmlNode.SelectSingleNode("//add[@key='BUDDI_REGION_CODE']");
					if (buddiRegionCodeAppSetting == null)
					{
						return null;
					}
					var valueAttr = buddiRegionCodeAppSetting.Attributes?["value"];
					if (valueAttr == null)
					{
						return null;
					}

					int regVal = 0;
					if (int.TryParse(valueAttr.Value, out regVal))
					{
						return regVal;
					}
				}
				catch { }

				return null;
			}
		}

		public Result OnStartup(UIControlledApplication application)
		{
			// The install folder is needed by the resolver's Azure storage branch and by
			// ConnectEnvironment, and the resolver is registered before the inner Application is
			// created, so loads it triggers go through the resolver.
			FindConnectClientInstall();
			AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
			_app = new Application(application.MainWindowHandle);
			InitCulture();
			StopRevitWorker();
			_app.OnStartup(application);
			return Result.Succeeded;
		}

		/// <summary>
		/// Acts only when this Revit process was started by a process named pwc; it then kills and
		/// waits for the first RevitWorker whose parent is this process, and any failure is only
		/// logged.
		/// </summary>
		private void StopRevitWorker()
		{
			try
			{
				var current = Process.GetCurrentProcess();
				var searcher =
					new ManagementObjectSearcher("select ParentProcessId from Win32_Process where ProcessId=" + current.Id);
				var retObjectCollection = searcher.Get();
				if (retObjectCollection.Count == 0)
				{
					return;
				}
				foreach (var retObject in retObjectCollection)
				{
					// Only the first returned row decides: a pwc parent leaves the loop to go on,
					// any other parent ends the method.
					var parent = Process.GetProcessById(int.Parse(retObject["ParentProcessId"].ToString()));
					if (string.Equals("pwc", parent.ProcessName.ToLower()))
					{
						break;
					}
					return;
				}

				var workers = Process.GetProcessesByName("RevitWorker");
				foreach (var worker in workers)
				{
					// Reuses the same searcher with a query for this worker's parent id.
					searcher.Query.QueryString = "select ParentProcessId from Win32_Process where ProcessId=" + worker.Id;
					foreach (var retObject in searcher.Get())
					{
						var parentId = int.Parse(retObject["ParentProcessId"].ToString());
						if (parentId != current.Id)
						{
							continue;
						}
						worker.Kill();
						worker.WaitForExit();
						Dms.Provider.WriteDebug("RevitWorker process stopped");
						// Stops after the first matching worker.
						return;
					}
				}
			}
			catch (Exception e)
			{
				Dms.Provider.WriteDebug("Cannot stop RevitWorker process: " + e.Message);
			}
		}

		public Result OnShutdown(UIControlledApplication application)
		{
			// Null-conditional because OnStartup may not have created the inner Application.
			_app?.OnShutdown(application);
			AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
			return Result.Succeeded;
		}

		private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
		{
			// Satellite resource requests; when no branch below applies, including every request
			// under culture "en", null is returned.
			if (args.Name.ToLower().Contains("resources"))
			{
				// Checked before the broader pwdiproject prefix, since these names also start with
				// pwdiproject; with culture "de" this loads the parent folder's
				// de\pwdiprojectpresentation.resources.dll.
				if (args.Name.ToLower().StartsWith("pwdiprojectpresentation") && _currentCultureName != "en")
				{
					string path = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, _currentCultureName, "pwdiprojectpresentation.resources.dll");
					if (!File.Exists(path))
					{
						return null;
					}
					return Assembly.LoadFrom(path);
				}

				if (args.Name.ToLower().StartsWith("pwdiproject.revit") && _currentCultureName != "en")
				{
					// Takes the simple name from the full name: "PWDIProject.Revit.resources,
					// Culture=de, ..." becomes PWDIProject.Revit.resources.dll under this
					// assembly's own de subfolder, not the parent.
					var assemblyNameWoExt = args.Name.Split(',')[0] + ".dll";
					assemblyNameWoExt = Path.Combine(AssemblyDirectory, _currentCultureName, assemblyNameWoExt);
					if (!File.Exists(assemblyNameWoExt))
					{
						return null;
					}
					return Assembly.LoadFrom(assemblyNameWoExt);
				}

				if (args.Name.ToLower().StartsWith("pwdiproject") && _currentCultureName != "en")
				{
					string path = Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, _currentCultureName, "pwdiproject.resources.dll");
					if (!File.Exists(path))
					{
						return null;
					}

					return Assembly.LoadFrom(path);
				}

				return null;
			}

			// Non-resource requests map by name prefix to fixed files under the parent folder; a
			// missing file makes Assembly.LoadFrom throw rather than return null.
			var root = Directory.GetParent(AssemblyDirectory).FullName;
			if (args.Name.ToLower().StartsWith("pwdiprojectpresentation"))
			{
				return Assembly.LoadFrom(Path.Combine(Directory.GetParent(AssemblyDirectory).FullName, "pwdiprojectpresentation.2.dll"));
			}

			if (args.Name.ToLower().StartsWith("pwdiproject"))
			{
				return Assembly.LoadFrom(Path.Combine(root, "pwdiproject.2.dll"));
			}

			if (args.Name.ToLower().StartsWith("dmsinterfaces"))
			{
				return Assembly.LoadFrom(Path.Combine(root, "dmsinterfaces.dll"));
			}

			if (args.Name.ToLower().StartsWith("documentformat.openxml"))
			{
				return Assembly.LoadFrom(Path.Combine(root, "OpenXml", "DocumentFormat.OpenXml.dll"));
			}

			if (args.Name.StartsWith("Bentley.Connect.Client.API", StringComparison.InvariantCultureIgnoreCase))
			{
				return Assembly.LoadFrom(Path.Combine(root, "Bentley.Connect.Client.API.dll"));
			}

			// Azure storage is served from here only when a Connect client install was found.
			if (args.Name.ToLower().StartsWith("microsoft.windowsazure.storage") && !string.IsNullOrEmpty(connectClientInstall))
			{
				return Assembly.LoadFrom(Path.Combine(root, "Microsoft.WindowsAzure.Storage.dll"));
			}

			if (args.Name.StartsWith("ProjectWise.Integrations.Common", StringComparison.InvariantCultureIgnoreCase))
			{
				return Assembly.LoadFrom(Path.Combine(root, "ProjectWise.Integrations.Common.dll"));
			}

			if (args.Name.StartsWith("Microsoft.Web.WebView2.Core", StringComparison.InvariantCultureIgnoreCase))
			{
				return Assembly.LoadFrom(Path.Combine(root, "Microsoft.Web.WebView2.Core.dll"));
			}

			if (args.Name.StartsWith("Microsoft.Web.WebView2.WinForms", StringComparison.InvariantCultureIgnoreCase))
			{
				return Assembly.LoadFrom(Path.Combine(root, "Microsoft.Web.WebView2.WinForms.dll"));
			}

			if (args.Name.StartsWith("PWAssemblyHosting", StringComparison.InvariantCultureIgnoreCase))
			{
				return Assembly.LoadFrom(Path.Combine(root, "PWAssemblyHosting.dll"));
			}

			// Names matching no prefix are left unresolved.
			return null;
		}

		public void Dispose()
		{
			// Disposes the inner Application created in OnStartup.
			_app.Dispose();
		}
	}
}
