/*
 * Hosts the project browser control in a Revit dockable pane and, once the page is shown, makes
 * its native window match its parent's size. SetupDockablePane registers the page as the pane
 * content, hidden by default at m_position, and attaches the plugin's shared project view model.
 * Each time the page becomes visible, a one-second timer starts. Its tick stops the timer and
 * copies the parent window's placement onto the page's window when their normal sizes differ.
 */
using Autodesk.Revit.UI;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Diagnostics.CodeAnalysis;
using PwdiProjectPresentation.ProjectPresentation;
using Autodesk.Revit.DB;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for Projectpalette.xaml
    /// </summary>
    internal partial class ProjectPalette : Page, IDockablePaneProvider
    {
        /// <summary>
        /// Initial dock side; a tab-behind target is only applied when this is Tabbed.
        /// </summary>
        DockPosition m_position = DockPosition.Left;
        DispatcherTimer _dispatcherTimer;
        private readonly Guid m_targetGuid;

        /// <summary>
        /// The timer is created before the null check on application, so the exception is thrown
        /// after the XAML has already loaded.
        /// </summary>
        public ProjectPalette(Guid mTargetGuid, Application application)
        {
            m_targetGuid = mTargetGuid;
            InitializeComponent();
            _dispatcherTimer = new DispatcherTimer();
            _dispatcherTimer.Tick += new EventHandler(dispatcherTimer_Tick);
            // One-second delay before the window size check.
            _dispatcherTimer.Interval = new TimeSpan(0, 0, 1);

            if (application == null)
            {
                throw new ArgumentNullException("application");
            }

            Application = application;
        }

        private Application Application
        {
            get;
            set;
        }

        public void SetupDockablePane(DockablePaneProviderData data)
        {
            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState();
            data.InitialState.DockPosition = m_position;
            data.VisibleByDefault = false;
            // An empty target Guid means there is no pane to tab behind.
            DockablePaneId id = m_targetGuid == Guid.Empty ? null : new DockablePaneId(m_targetGuid);

            if (m_position == DockPosition.Tabbed)
                data.InitialState.TabBehind = id;

            // The view model is attached when Revit asks for the pane setup, not in the
            // constructor.
            projectControl.ProjectBrowserViewModel = ProjectPlugin.Application.Instance.ProjectViewModel;
        }

        private void Page_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only a change to visible starts the delayed size check; hiding does nothing.
            if (e.NewValue is bool && (bool) e.NewValue)
            {
                if (_dispatcherTimer != null)
                {
                    _dispatcherTimer.Start();
                }

                projectControl.UpdateLayout();
            }
        }

        /// <summary>
        /// The timer is stopped first, so each visibility change triggers exactly one size check.
        /// </summary>
        private void dispatcherTimer_Tick(object sender, EventArgs e)
        {
            if (_dispatcherTimer != null)
            {
                _dispatcherTimer.Stop();
            }

            // If the page is not yet hosted in a native window, there is nothing to resize.
            var source = PresentationSource.FromVisual(this) as System.Windows.Interop.HwndSource;
            if (source == null)
            {
                return;
            }

            IntPtr parent = Win32.GetParent(source.Handle);
            if (parent != IntPtr.Zero)
            {
                Win32.WINDOWPLACEMENT parPlacement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(parent, ref parPlacement);

                Win32.WINDOWPLACEMENT placement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(source.Handle, ref placement);

                // Only the normal width and height are compared. When either differs, the parent's
                // whole placement, position included, is applied.
                if (placement.NormalPosition.Width != parPlacement.NormalPosition.Width ||
                    placement.NormalPosition.Height != parPlacement.NormalPosition.Height)
                {
                    Win32.SetWindowPlacement(source.Handle, ref parPlacement);
                }
            }
        }
    }
}
