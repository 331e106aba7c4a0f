/*
 * A sign-in window that creates its view model from the shared OIDC client and binds to it. If
 * given a native parent, it is owned by that window and centred over it. When loaded, it runs
 * LoginAsync and closes itself. IsClosed, set by OnClosed, stops both OnLoaded and Dispose from
 * closing it a second time.
 */
using System;
using System.Windows;
using System.Windows.Interop;

namespace Bentley.Deliverables.Login.Dialogs
{
    /// <summary>
    /// The sign-in dialog: runs the interactive sign-in of <see cref="MainLoginViewModel"/> in the user's browser and
    /// closes when it has a result.
    /// </summary>
    public partial class MainLoginWindow : Window, IDisposable
    {
        public MainLoginWindow(IntPtr? hWndParent)
        {
            InitializeComponent();
            ViewModel = new MainLoginViewModel(OidcLogin.Instance.Client);
            DataContext = ViewModel;
            // A null or zero handle, or a failed rectangle lookup, leaves the default startup
            // location.
            if (hWndParent.HasValue && hWndParent.Value != IntPtr.Zero)
            {
                new WindowInteropHelper(this).Owner = hWndParent.Value;
                if (NativeMethods.CallGetWndRect(hWndParent.Value, out RECT parent))
                {
                    WindowStartupLocation = WindowStartupLocation.Manual;
                    // For a parent spanning 100 to 900 and a width of 400: 100 + (800 - 400) / 2 =
                    // 300.
                    Left = parent.Left + (parent.Right - parent.Left - Width) / 2;
                    Top = parent.Top + (parent.Bottom - parent.Top - Height) / 2;
                }
            }
        }

        public MainLoginViewModel ViewModel { get; }

        public bool IsClosed { get; private set; }

        private async void OnLoaded(object sender, RoutedEventArgs e)
        {
            await ViewModel.LoginAsync();
            if (!IsClosed)
            {
                Close();
            }
        }

        private void OnClosed(object sender, EventArgs e)
        {
            IsClosed = true;
        }

        public void Dispose()
        {
            if (!IsClosed)
            {
                // Going through the dispatcher lets Dispose be called from a thread other than the
                // window's.
                Dispatcher.Invoke(Close);
            }
        }
    }
}
