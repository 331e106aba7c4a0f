/*
 * A WPF page serves as a dockable pane whose content is the plugin's project browser control.
 * SetupDockablePane hides the pane by default, docks it to the right, and binds the control to the
 * application's project view model. Each time the page becomes visible, a one-shot one-second
 * timer compares the host window's size with its parent's. On a mismatch, it copies the parent's
 * placement onto the host.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Autodesk.Revit.UI;
using ProjectPlugin.Utils;


namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for ProjectPalette.xaml
    /// </summary>
    public partial class ProjectPalette : Page, IDockablePaneProvider
    {
        /// <summary>
        /// The timer is one-shot: each tick stops it, and only a visibility change starts it again.
        /// </summary>
        private DispatcherTimer _dispatcherTimer;
        private readonly Guid m_targetGuid;
        private DockPosition m_position = DockPosition.Right;

        public ProjectPalette(Guid mTargetGuid)
        {
            m_targetGuid = mTargetGuid;
            InitializeComponent();
            _dispatcherTimer = new DispatcherTimer();
            _dispatcherTimer.Tick += dispatcherTimer_Tick;
            _dispatcherTimer.Interval = new TimeSpan(0, 0, 1);
        }
        // implement IDockablePaneProvider
        private Application op;
        public Application Application { get { return op; } set { op = value; } }
        public void SetupDockablePane(DockablePaneProviderData data)
        {
            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState();
            data.InitialState.DockPosition = m_position;
            data.VisibleByDefault = false;

            // An empty target GUID means there is no pane to tab behind. The id is used only when
            // the position is Tabbed.
            DockablePaneId id = (m_targetGuid == Guid.Empty) ? null : new DockablePaneId(m_targetGuid);

            if (DockPosition.Tabbed == m_position)
                data.InitialState.TabBehind = id;
            projectControl.ProjectBrowserViewModel = ProjectPlugin.Application.Instance.ProjectViewModel;
        }



        private void Page_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only a change to visible starts the timer; hiding the page does nothing.
            if (e.NewValue is bool && (bool)e.NewValue == true)
            {
                if (null != _dispatcherTimer)
                    _dispatcherTimer.Start();
            }
        }


        void dispatcherTimer_Tick(object sender, EventArgs e)
        {
            if (null != _dispatcherTimer)
                _dispatcherTimer.Stop();

            // Before the page is hosted in a window there is no HwndSource, and the tick does
            // nothing.
            var hWs = PresentationSource.FromVisual(this) as System.Windows.Interop.HwndSource;

            if (null == hWs)
                return;

            var parentWindow = Win32.GetParent(hWs.Handle);


            if (parentWindow != IntPtr.Zero)
            {
                var prnWp = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(parentWindow, ref prnWp);

                var currWp = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(hWs.Handle, ref currWp);

                // Only the normal-position sizes are compared, but on a mismatch the whole
                // placement, including position, is copied from the parent.
                if (currWp.NormalPosition.Width != prnWp.NormalPosition.Width ||
                    currWp.NormalPosition.Height != prnWp.NormalPosition.Height)
                {
                    Win32.SetWindowPlacement(hWs.Handle, ref prnWp);
                }
            }
        }
    }
}
