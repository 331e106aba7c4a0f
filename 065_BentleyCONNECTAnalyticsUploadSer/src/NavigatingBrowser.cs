/*
 * Wraps a WPF WebBrowser so its address can be data-bound through Source and its Navigating and
 * Navigated events reach view-model commands. Setting Source pushes the address into the browser
 * through the change callback. Each browser event is handed to the matching command together with
 * the browser itself.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Navigation;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    public sealed class NavigatingBrowser : Decorator
    {
        public static readonly DependencyProperty SourceProperty = DependencyProperty.Register("Source", typeof(Uri),
            typeof(NavigatingBrowser), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSourcePropertyChanged));

        public static readonly DependencyProperty NavigatingCommandProperty = DependencyProperty.Register("NavigatingCommand",
            typeof(ICommand), typeof(NavigatingBrowser));

        public static readonly DependencyProperty NavigatedCommandProperty = DependencyProperty.Register("NavigatedCommand",
            typeof (ICommand), typeof (NavigatingBrowser));

        public Uri Source
        {
            get { return (Uri)GetValue(SourceProperty); }
            set { SetValue(SourceProperty, value); }
        }

        public ICommand NavigatingCommand
        {
            get { return (ICommand)GetValue(NavigatingCommandProperty); }
            set { SetValue(NavigatingCommandProperty, value); }
        }

        public ICommand NavigatedCommand
        {
            get { return (ICommand)GetValue(NavigatedCommandProperty); }
            set { SetValue(NavigatedCommandProperty, value); }
        }

        public NavigatingBrowser()
        {
            var webBrowser = new WebBrowser();
            Child = webBrowser;
            // These handlers are attached once, in the constructor, and the callbacks below assume
            // Child is still this WebBrowser.
            webBrowser.Navigating += OnNavigating;
            webBrowser.Navigated += OnNavigated;
        }

        private void OnNavigating(object sender, NavigatingCancelEventArgs e)
        {
            // CanExecute sees only the event arguments, while Execute receives a pair of the
            // browser and the arguments, so the command can set e.Cancel to stop the navigation or
            // inspect the browser.
            if (NavigatingCommand != null && NavigatingCommand.CanExecute(e))
            {
                NavigatingCommand.Execute(Tuple.Create(Child as WebBrowser, e));
            }
        }

        private void OnNavigated(object sender, NavigationEventArgs e)
        {
            if (NavigatedCommand != null && NavigatedCommand.CanExecute(e))
            {
                NavigatedCommand.Execute(Tuple.Create(Child as WebBrowser, e));
            }
        }

        private static void OnSourcePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs eventArgs)
        {
            var bindable = (NavigatingBrowser)d;
            var webBrowser = (WebBrowser)bindable.Child;
            var newSource = (Uri) eventArgs.NewValue;
            // Setting the Source property of a WebBrowser starts a navigation, so an unchanged Uri
            // is skipped; Equals handles null on either side.
            if (!Equals(newSource, webBrowser.Source))
            {
                webBrowser.Source = newSource;
            }
        }
    }
}
