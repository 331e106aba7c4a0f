using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows;

namespace IssuesPresentation.Utils
{
	// This class watches a window and stores its 
	// position in some storage. The window has a matching property
	// in Settings.Designer.cs.
	public class WindowLocationHolder
	{
		string _locationStorage;
		const char Delimiter = ';';

		Window _wnd;
		bool _resetSizeToContent;
		public WindowLocationHolder(Window wnd, string location, bool handleVisibilityChange = false)
		{
			_locationStorage = location;
			_wnd = wnd;

			if (handleVisibilityChange)
				wnd.IsVisibleChanged += Wnd_IsVisibleChanged;
			else
			{
				_resetSizeToContent = true;
				wnd.Loaded += (s, e) => LoadPosition();
				wnd.Closing += (s, e) => SavePosition();
			}
		}

		void Wnd_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if ((bool)e.NewValue)
				LoadPosition();
			else
				SavePosition();
		}

		// Format for saved value of window location, width/height and window state is:
		//  "left;top;width;height;windowState"
		// 
		// Note:
		//   It is correct to save "ActualWidth" and "ActualHeight" values for width and height
		// even if window's "SizeToContent" property is set other than "Manual".
		// If window's height is set automatically based on content then by storing actual height 
		// it can handle situation when user manually sets window's height to more than content size and then
		// restarts application.
		//   Once loaded, height will be manually set to more than needed, but user still will be able to 
		// change it back to smaller height by sizing window with a mouse.
		//   Later problem could be solved in this application my manually resetting SizeToContent to Manual
		// once user modifies window's size, but it will be unnecessary additional logic. 
		// Application may consider new size as final one and should handle later changes by itself. :-/

		void SavePosition()
		{
			var prop = Properties.Settings.Default.GetType().GetProperty(_locationStorage);
			if (prop == null)
				return;

			Rect bounds = _wnd.RestoreBounds;
			bool useActual = _wnd.WindowState == WindowState.Normal || bounds.IsEmpty;
			string userDataCoding = (useActual ? _wnd.Left : bounds.Left).ToString(CultureInfo.InvariantCulture)
				+ Delimiter
				+ (useActual ? _wnd.Top : bounds.Top).ToString(CultureInfo.InvariantCulture)
				+ Delimiter
				+ (useActual ? _wnd.ActualWidth : bounds.Width).ToString(CultureInfo.InvariantCulture)
				+ Delimiter
				+ (useActual ? _wnd.ActualHeight : bounds.Height).ToString(CultureInfo.InvariantCulture)
				+ Delimiter
				+ (_wnd.WindowState == WindowState.Minimized ? WindowState.Normal : _wnd.WindowState);

			prop.SetValue(Properties.Settings.Default, userDataCoding);
			Properties.Settings.Default.Save();
		}

		void LoadPosition()
		{
			var prop = Properties.Settings.Default.GetType().GetProperty(_locationStorage);
			if (prop == null)
				return;

			string savedCoords = prop.GetValue(Properties.Settings.Default) as string;
			if (savedCoords == null)
				return;

			var coords = savedCoords.Split(Delimiter);

			if (coords.Length < 5)
				return;

			try
			{
				_wnd.Left = double.Parse(coords[0], CultureInfo.InvariantCulture);
				_wnd.Top = double.Parse(coords[1], CultureInfo.InvariantCulture);
				_wnd.Width = double.Parse(coords[2], CultureInfo.InvariantCulture);
				_wnd.Height = double.Parse(coords[3], CultureInfo.InvariantCulture);
				_wnd.WindowState = (WindowState)Enum.Parse(typeof(WindowState), coords[4]);

				if (_resetSizeToContent)
					_wnd.SizeToContent = SizeToContent.Manual;
			}
			catch (Exception ex)
			{
				IssuesProvider.IrsClient.MsgProvider.LogMessage(String.Empty, IssuesProvider.LogSeverity.Error, false, ex);
			}
		}
	}
}
