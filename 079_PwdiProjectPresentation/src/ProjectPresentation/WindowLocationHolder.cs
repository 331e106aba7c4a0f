/*
 * Saves and restores a window's position, size and state in an application-settings string
 * property, whose name is passed in and looked up by reflection. Either visibility changes drive
 * it (load when shown, save when hidden) or Loaded and Closing do. In the second mode, a restored
 * window also has SizeToContent switched to Manual. The stored text is left;top;width;height;state
 * in invariant culture, for example 100;50;800;600;Maximized.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Windows;

namespace PwdiProjectPresentation.ProjectPresentation
{
    public class WindowLocationHolder
    {
        readonly String _locationStorage;
        readonly System.Windows.Window _wnd;
        const char Delimiter = ';';
        /// <summary>
        /// Set only in the Loaded/Closing mode.
        /// </summary>
        readonly bool _resetSizeToContent;

        public WindowLocationHolder(System.Windows.Window wnd, String location, bool handleVisibilityChange = false)
        {
            _locationStorage = location;
            _wnd = wnd;
            if (handleVisibilityChange)
            {
                wnd.IsVisibleChanged += new DependencyPropertyChangedEventHandler(Wnd_IsVisibleChanged);
            }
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

        void SavePosition()
        {
            var prop = Properties.Settings.Default.GetType().GetProperty(_locationStorage);
            // An unknown settings name turns saving off without an error.
            if (prop == null)
            {
                return;
            }
            // For a maximized window, the restore rectangle is saved, so reopening returns to the
            // normal-size bounds. In the normal state, or without restore bounds, the current
            // bounds are used.
            var bounds = _wnd.WindowState == WindowState.Normal || _wnd.RestoreBounds.IsEmpty
                ? new Rect(_wnd.Left, _wnd.Top, _wnd.ActualWidth, _wnd.ActualHeight)
                : _wnd.RestoreBounds;
            // Minimized is stored as Normal, so this code never saves a minimized state.
            var state = _wnd.WindowState == WindowState.Minimized ? WindowState.Normal : _wnd.WindowState;
            var value = bounds.Left.ToString(CultureInfo.InvariantCulture)
                + Delimiter + bounds.Top.ToString(CultureInfo.InvariantCulture)
                + Delimiter + bounds.Width.ToString(CultureInfo.InvariantCulture)
                + Delimiter + bounds.Height.ToString(CultureInfo.InvariantCulture)
                + Delimiter + state;
            prop.SetValue(Properties.Settings.Default, value);

            Properties.Settings.Default.Save();
        }

        void LoadPosition()
        {
            PropertyInfo prop = Properties.Settings.Default.GetType().GetProperty(_locationStorage);
            if (prop == null)
            {
                return;
            }
            string value = prop.GetValue(Properties.Settings.Default) as string;
            if (value == null)
            {
                return;
            }
            var parts = value.Split(Delimiter);
            // A missing or short value leaves the window where it is.
            if (parts.Length < 5)
            {
                return;
            }
            try
            {
                // Values are applied in order; a parse failure silently stops the rest and keeps
                // those already applied.
                _wnd.Left = Double.Parse(parts[0], CultureInfo.InvariantCulture);
                _wnd.Top = Double.Parse(parts[1], CultureInfo.InvariantCulture);
                _wnd.Width = Double.Parse(parts[2], CultureInfo.InvariantCulture);
                _wnd.Height = Double.Parse(parts[3], CultureInfo.InvariantCulture);
                _wnd.WindowState = (WindowState)Enum.Parse(typeof(WindowState), parts[4]);
                if (_resetSizeToContent)
                {
                    // Stops content sizing from replacing the restored Width and Height.
                    _wnd.SizeToContent = SizeToContent.Manual;
                }
            }
            catch
            {
            }
        }
    }
}
