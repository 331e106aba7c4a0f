/*
 * Holds the settings for one print or PDF-export run: document name, printer, predefined and
 * selected project folders, single-sheet choice and the output hook. It also attaches itself to a
 * dialog window once that window's controls are recognised.
 */
using System;
using System.Collections.Generic;
using DmsApi;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using System.Windows.Controls;
using System.Windows.Forms;
using PwdiProjectPresentation;
using ProjectPlugin.Utils;
using static ProjectPlugin.Utils.Extenstions;
using System.Linq;
using static ProjectPlugin.Utils.WndProcHook;

namespace ProjectPlugin.IntegratedCmdHandlers
{
	class PrintPdfWndHook : WndProcHook, IHook
	{
		/// <summary>
		/// Control ids that a window must contain for ProcessWindow to accept it.
		/// </summary>
		protected List<int> _probeIds;
		protected string _selectedLocation;
		protected IntPtr _thisWindow;

		public WinHooks WinHook
		{
			get; set;
		}

		protected void UnHook() => WinHook?.UnHook();
		
		public string ProjectName
		{
			get; set;
		}
		
		public string PrinterToUse
		{
			get; set;
		}
		
		public PrintOutputHookBase PrintOutputHook
		{
			get; set;
		}

		public ProjectFolder PredefinedProjectFolder
		{
			get; set;
		}

		public ProjectFolder SelectedProjectFolder
		{
			get; set;
		}

		public bool? SingleSheet
		{
			get; set;
		}
		/// <summary>
		/// A window matches only when every id in _probeIds is found among its dialog items. The
		/// matching handle is stored, the global hook is removed and this hook attaches to it.
		/// </summary>
		public virtual void ProcessWindow(IntPtr hwnd)
		{
			if ( _probeIds.All ( itm => Win32.GetDlgItem ( hwnd, itm ) != IntPtr.Zero ) )
			{
				_thisWindow = hwnd;
				WinHook.UnHook ();
				Attach ( hwnd );
			}
		}
	}
}
