/*
 * Shows a modeless progress window, owned by the host main window, whose stage text, bar style,
 * range and value worker code can update from any thread. InitStage and the Status, Value, Style,
 * NewMaxValue and EnableCancelling setters check InvokeRequired. They then either run their Handle
 * method directly or post it to the window's thread with BeginInvoke, and the display-changing
 * Handle methods end with DoEvents. Start must run first, because the setters return silently
 * while no window exists; Stop or Dispose closes the window. After Cancel sets IsCancelled, stage,
 * status, value and style updates are ignored, so the cancelling display stays.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ProjectWise.Integrations.Common.Utils;
using EwsProxy.Extension;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    #region CProgressDialog
    /// <summary>
    /// Holds one window at a time: Start creates it and Stop clears the reference, so the class can
    /// be started again after stopping.
    /// </summary>
    internal class ProgressDialog : IDisposable
    {
        #region Private members

        private string _title;
        /// <summary>
        /// Gate checked by Window_Closing: until Stop sets it, any attempt to close the window is
        /// cancelled, and the tick handler stops rescheduling the timer once it is set.
        /// </summary>
        private bool _closeEnabled;
        /// <summary>
        /// Reentry guard for DoEvents, shared with the timer tick, because Application.DoEvents can
        /// dispatch handlers that call DoEvents again.
        /// </summary>
        private bool _busy;
        private ProgressDlgWindow _progressWindow;
        /// <summary>
        /// A Windows Forms timer, so its ticks run on the thread that owns the window's message
        /// loop.
        /// </summary>
        private Timer _updateTimer;

        #endregion Private members

        #region Private constructors

        private ProgressDialog()
        {
        }

        #endregion Private constructors
        #region Public constructors

        public ProgressDialog(string progressDialogTitle) : this()
        {
            _title = progressDialogTitle;
            _closeEnabled = false;
            _isCancelled = false;
            // The timer is created here but only started in Window_Load, once the window exists.
            _updateTimer = new Timer();
            _updateTimer.Interval = 500;
            _busy = false;

            _updateTimer.Tick += new EventHandler((s, e) =>
            {
                // Stopping before pumping messages keeps a second tick from queuing while DoEvents
                // is running; the timer restarts afterwards, about every 500 ms, until closing is
                // allowed.
                _updateTimer.Stop();
                if (!_busy)
                    DoEvents();

                if (!_closeEnabled)
                    _updateTimer.Start();
            });
        }

        #endregion Public constructors

        #region Public methods

        public void Start()
        {
            // Each call builds a new window and wires the Closing, Cancel click and Load handlers.
            // A second Start without Stop replaces the reference and leaves the earlier window
            // unmanaged.
            _progressWindow = new ProgressDlgWindow();
            _progressWindow.Text = _title;
            _progressWindow.btnCancel.Text = LocalizedStrings.Cancel;
            _progressWindow.Closing += new System.ComponentModel.CancelEventHandler(Window_Closing);
            _progressWindow.btnCancel.Click += new EventHandler(Window_btnCancel_Click);
            _progressWindow.Load += new EventHandler(Window_Load);
            // The AppWindow owner makes the host main window the parent, so the dialog stays above
            // it.
            _progressWindow.Show(new AppWindow());
        }

        public void Stop()
        {
            if (_progressWindow == null)
                return;

            // From another thread, the close is posted to the window's thread, and _closeEnabled
            // is set there just before Close so that Window_Closing lets it through.
            if (_progressWindow.InvokeRequired)
            {
                // The local copy keeps the posted lambda working on this instance even if the
                // field changes before the lambda runs.
                ProgressDlgWindow window = _progressWindow;
                window.BeginInvoke(new Action(() =>
                {
                    _closeEnabled = true;
                    window.Close();
                }));
            }
            else
            {
                _closeEnabled = true;
                _progressWindow.Close();
            }

            while (!_closeEnabled) ;
            _progressWindow = null;
        }

        private void HandleInitStage(string stageName, ProgressBarStyle style, int maxValue, bool canCancel)
        {
            // After cancellation, a stage change must not overwrite the cancelling text.
            if (IsCancelled)
                return;

            _progressWindow.tbStatus.Text = stageName;
            _progressWindow.progressBar.Style = style;
            // In marquee mode the range is forced to 0..1, so a maxValue of 0 still leaves a valid
            // range.
            _progressWindow.progressBar.Maximum = (ProgressBarStyle.Marquee == style) ? 1 : maxValue;
            _progressWindow.progressBar.Minimum = 0;
            _progressWindow.progressBar.Value = 0;
            _progressWindow.btnCancel.Enabled = canCancel;
            DoEvents();
        }

        public void InitStage(string stageName, ProgressBarStyle style, int maxValue, bool canCancel)
        {
            if (_progressWindow == null)
                return;

            if (_progressWindow.InvokeRequired)
            {
                _progressWindow.BeginInvoke(new Action(() =>
                {
                    HandleInitStage(stageName, style, maxValue, canCancel);
                }));
            }
            else
            {
                HandleInitStage(stageName, style, maxValue, canCancel);
            }
        }

        private void HandleStatusChanged(string value)
        {
            if (IsCancelled)
                return;

            _progressWindow.tbStatus.Text = value;
            DoEvents();
        }

        public string Status
        {
            set
            {
                if (_progressWindow == null)
                    return;

                if (_progressWindow.InvokeRequired)
                {
                    _progressWindow.BeginInvoke(new Action(() => 
                    {
                        HandleStatusChanged(value);
                    }));
                }
                else
                {
                    HandleStatusChanged(value);
                }
            }
        }

        private void HandleValueChanged(int value)
        {
            if (IsCancelled)
                return;

            if (_progressWindow.progressBar.Maximum < value)
                value = _progressWindow.progressBar.Maximum;
            
            // Setting one step higher and then the real value moves the bar straight to the new
            // position. When value equals Maximum (for example 10 of 10), there is no room for
            // value + 1, so Maximum is raised to 11, Value is set to 11, and Maximum drops back to
            // 10. A request of 12 on a bar with Maximum 10 is first clamped to 10.
            if (value == _progressWindow.progressBar.Maximum)
            {
                _progressWindow.progressBar.Maximum++;
                _progressWindow.progressBar.Value = value + 1;
                _progressWindow.progressBar.Maximum--;
            }
            else
            {
                _progressWindow.progressBar.Value = value + 1;
            }
            _progressWindow.progressBar.Value = value;
            DoEvents();
        }

        public int Value
        {
            get { return _value; }
            set
            {
                if (_progressWindow == null)
                    return;

                if (_progressWindow.InvokeRequired)
                {
                    _progressWindow.BeginInvoke(new Action(() =>
                    {
                        HandleValueChanged(value);
                    }));
                }
                else
                {
                    HandleValueChanged(value);
                }
                // Records the requested, unclamped value even when the update is posted or skipped
                // because of cancellation; the getter returns this number, not the bar's position.
                _value = value;
            }
        }

        private void HandleStyleChanged(ProgressBarStyle style)
        {
            if (IsCancelled)
                return;

            if (ProgressBarStyle.Marquee == style)
                _progressWindow.progressBar.Maximum = 1;
            _progressWindow.progressBar.Style = style;
            DoEvents();
        }

        public ProgressBarStyle Style
        {
            set
            {
                if (_progressWindow == null)
                    return;

                if (_progressWindow.InvokeRequired)
                {
                    _progressWindow.BeginInvoke(new Action(() =>
                    {
                        HandleStyleChanged(value);
                    }));
                }
                else
                {
                    HandleStyleChanged(value);
                }
            }
        }

        private void HandleNewMaxValueChanged(int value)
        {
            if (IsCancelled)
                return;

            // Value is reset before the new Maximum is applied, so a smaller maximum cannot fall
            // below the current position.
            _progressWindow.progressBar.Value = 0;
            _progressWindow.progressBar.Minimum = 0;
            _progressWindow.progressBar.Maximum = value;
            DoEvents();
        }

        public int NewMaxValue
        {
            set
            {
                if (_progressWindow == null)
                    return;

                if (_progressWindow.InvokeRequired)
                {
                    _progressWindow.BeginInvoke(new Action(() =>
                    {
                        HandleNewMaxValueChanged(value);
                    }));
                }
                else
                {
                    HandleNewMaxValueChanged(value);
                }
            }
        }

        /// <summary>
        /// Unlike the other Handle methods, this one still runs after cancellation.
        /// </summary>
        private void HandleEnableCancellingChanged(bool value)
        {
            _progressWindow.btnCancel.Enabled = value;
            DoEvents();
        }

        public bool EnableCancelling
        {
            set
            {
                if (_progressWindow == null)
                    return;

                if (_progressWindow.InvokeRequired)
                {
                    _progressWindow.BeginInvoke(new Action(() =>
                    {
                        HandleEnableCancellingChanged(value);
                    }));
                }
                else
                {
                    HandleEnableCancellingChanged(value);
                }
            }
        }

        public bool IsCancelled
        {
            get { return _isCancelled; }
            set
            {
                // The cancelling stage is shown before the flag is set, because HandleInitStage
                // returns early once IsCancelled is true. This setter does not marshal to the
                // window's thread itself.
                if (true == value)
                    InitStage(LocalizedStrings.Cancelling, ProgressBarStyle.Marquee, 0, false);
                _isCancelled = value;
                DoEvents();
            }
        }

        // jus in case adlib doesn't flow the UI.
        public void DoEvents()
        {
            if (_progressWindow == null)
                return;

            // A nested call returns at once, for example one made from a handler that
            // Application.DoEvents dispatches.
            if (_busy)
                return;

            _busy = true;
            _progressWindow.SuspendLayout();
            _progressWindow.Refresh();
            _progressWindow.ResumeLayout();
            System.Windows.Forms.Application.DoEvents();
            _busy = false;
        }

        private void HandleBtnCancel_Click()
        {
            bool bCanCancel = true;
            // With no subscriber, cancelling goes ahead; a subscriber returning false vetoes it.
            // With several subscribers, only the last one's return value counts.
            if (null != OnCancelButton)
                bCanCancel = OnCancelButton();

            if (!bCanCancel)
                return;

            IsCancelled = true;
        }

        #endregion Public methods
        #region Private methods

        private void Window_btnCancel_Click(object sender, EventArgs e)
        {
            if (_progressWindow.InvokeRequired)
            {
                _progressWindow.BeginInvoke(new Action(() =>
                {
                    HandleBtnCancel_Click();
                }));
            }
            else
            {
                HandleBtnCancel_Click();
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // This also blocks the user from closing the window with its close box while work is
            // running.
            if (!_closeEnabled)
            {
                // ignore.
                e.Cancel = true;
                return;
            }

            // Once closing is allowed, the timer stops so no tick pumps messages for a closed
            // window.
            _updateTimer.Stop();
        }

        #endregion Private methods

        #region ProgressDialog properties
        private int _value;

        private bool _isCancelled;
        #endregion Public properties

        #region ProgressDialog public callbacks
        public delegate bool CancelHandler();

        public event CancelHandler OnCancelButton;
        #endregion

        #region IDisposable
        /// <summary>
        /// Closes the window through Stop before releasing the timer.
        /// </summary>
        public void Dispose()
        {
            Stop();
            _updateTimer.Dispose();
        }
        #endregion
        private void Window_Load(object sender, EventArgs e)
        {
            // Centres the bar horizontally in the window's client area and keeps its vertical
            // position.
            _progressWindow.progressBar.Location = new Point((_progressWindow.ClientSize.Width - _progressWindow.progressBar.Width) / 2, _progressWindow.progressBar.Location.Y);

            Win32.RECT r = new ProjectWise.Integrations.Common.Utils.Win32.RECT();

            Win32.GetWindowRect(Application.MainWindow, ref r);

            _progressWindow.Left = r.X + (r.Width - _progressWindow.Width) / 2;
            // Centres the dialog horizontally over the main window and places it one dialog height
            // below the vertical centre. For example, a main window with Y 100 and Height 600 and
            // a dialog of Height 150 give Top = 100 + 225 + 150 = 475.
            _progressWindow.Top = r.Y + (r.Height - _progressWindow.Height) / 2 + _progressWindow.Height;
            
            // Ticks start only after the window has loaded, so DoEvents always has a window to
            // refresh.
            _updateTimer.Start();
        }
    }
    #endregion CProgressDialog

    #region IWin32Window
    /// <summary>
    /// Supplies the host main window's handle as an IWin32Window, so it can serve as the owner
    /// passed to Show.
    /// </summary>
    class AppWindow : IWin32Window
    {
        IntPtr m_Handle;

        #region IWin32Window Members
        public IntPtr Handle
        {
            get
            {
                // The handle is read from Application.MainWindow on first use and cached; it is
                // read again only while the cached value is zero.
                if (m_Handle == IntPtr.Zero)
                {
                    m_Handle = (IntPtr)Application.MainWindow;
                }
                return m_Handle;
            }
        }
        #endregion
    }
    #endregion IWin32Window
}
