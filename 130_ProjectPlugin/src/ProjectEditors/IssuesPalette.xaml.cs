/*
 * Dockable Revit page that hosts the issues list. Revit calls SetupDockablePane to register the
 * page, which starts hidden and docked at the bottom. The same call binds the issues control to
 * the application's shared issues view model. Each time the page becomes visible, a one-second
 * timer starts. On its one tick, the page's native window takes its parent window's placement if
 * their normal sizes differ.
 */
using Autodesk.Revit.UI;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using ProjectPlugin.Utils;
using System.Windows.Threading;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for IssuesPalette.xaml
    /// </summary>
    public partial class IssuesPalette : Page, IDockablePaneProvider
    {
        private DispatcherTimer _dispatcherTimer;
        /// <summary>
        /// Initial dock position; only the Tabbed value makes the target pane id take effect.
        /// </summary>
        private DockPosition m_position = DockPosition.Bottom;
        private readonly Guid m_targetGuid;
        private Application _app;
        public Application Application
        {
            get { return _app; }
            set { _app = value; }
        }
        public IssuesPalette(Guid mTargetGuid)
        {
            m_targetGuid = mTargetGuid;
            InitializeComponent();
            _dispatcherTimer = new DispatcherTimer();
            _dispatcherTimer.Tick += dispatcherTimer_Tick;
            _dispatcherTimer.Interval = new TimeSpan(0, 0, 1);
        }

        public void SetupDockablePane(DockablePaneProviderData data)
        {
            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState()
            {
                DockPosition = m_position
            };
            data.VisibleByDefault = false;
            // An empty Guid means there is no pane to tab behind.
            DockablePaneId target = m_targetGuid == Guid.Empty ? null : new DockablePaneId(m_targetGuid);
            if (DockPosition.Tabbed == m_position)
                data.InitialState.TabBehind = target;
            issuesControl.IssuesListViewModel = Application.Instance.IssuesListViewModel;
        }

        void Page_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // The timer is started only when visibility turns on; hiding the page does nothing
            // here.
            if((e.NewValue is bool) && (bool)e.NewValue)
            {
                if (null != _dispatcherTimer)
                    _dispatcherTimer.Start();
            }
        }

        /// <summary>
        /// Stops the timer first so the resize check runs once for each time the page is shown.
        /// </summary>
        void dispatcherTimer_Tick(object sender, EventArgs e)
        {
            if (null != _dispatcherTimer)
                _dispatcherTimer.Stop();
            var hwndSource = PresentationSource.FromVisual(this) as HwndSource;
            // Until the page is hosted in a native window there is nothing to resize.
            if (null == hwndSource) return;
            var parentHanlde = Win32.GetParent(hwndSource.Handle);
            if (parentHanlde != IntPtr.Zero)
            {
                var parentPlacement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(parentHanlde, ref parentPlacement);
                var targetPlacement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(hwndSource.Handle, ref targetPlacement);

                // Only the width and height of the normal positions are compared, but when they
                // differ the parent's whole placement, position included, is copied.
                if ((targetPlacement.NormalPosition.Width != parentPlacement.NormalPosition.Width)
                    || (targetPlacement.NormalPosition.Height != parentPlacement.NormalPosition.Height))
                    Win32.SetWindowPlacement(hwndSource.Handle, ref parentPlacement);
            }
        }
    }
}
