/*
 * Attached properties that let a WPF WebBrowser be driven by data binding. Setting BindableSource
 * navigates the browser. When UpdateBindableSourceOnNavigated is on, Navigating and Navigated
 * handlers keep a private IsBrowserLoading flag and write the browser's final Source back into
 * BindableSource, which binds two-way by default, so the bound value follows redirects. The flag
 * and a Source comparison keep that write-back from starting another navigation.
 * CollapseWhileBindableSourceIsBlankPage hides the browser during a navigation until a page other
 * than about:blank arrives.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace ConnectProjectsIntegration.Ui.Utils
    {
    internal class WebBrowserBehavior
        {
        /// <summary>
        /// Compared with each navigated URI, so loading about:blank keeps a collapsed browser
        /// hidden.
        /// </summary>
        private static readonly Uri s_BlankPage = new Uri("about:blank");

        // Attached property "BindableSource" definition
        public static readonly DependencyProperty BindableSourceProperty = DependencyProperty.RegisterAttached("BindableSource", typeof(Uri), typeof(WebBrowserBehavior), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnBindableSourcePropertyChanged));

        public static Uri GetBindableSource(WebBrowser dependencyObj)
            {
            return (Uri)dependencyObj.GetValue(BindableSourceProperty);
            }

        public static void SetBindableSource(WebBrowser dependencyObj, Uri newValue)
            {
            // SetCurrentValue changes the value without replacing a binding set on the property,
            // so a two-way binding stays attached and receives the new URI.
            dependencyObj.SetCurrentValue(BindableSourceProperty, newValue);
            }

        private static void OnBindableSourcePropertyChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
            {
            WebBrowser browser = dependencyObj as WebBrowser;
            if (null == browser)
                return;

            Uri uri = eventArgs.NewValue as Uri;
            // A null value leaves the browser where it is. After that, a URI equal to
            // browser.Source is skipped only when IsBrowserLoading is false; while a load is in
            // progress the navigation is always issued.
            if (null == uri)
                return;

            // See whether we really need to navigate to the requested URI...
            if (!GetIsBrowserLoading(browser))
               if (browser.Source == uri)
                    return;

            bool collapseWhileBindableSourceIsBlankPage = GetCollapseWhileBindableSourceIsBlankPage(browser);
            // With the option on, every navigation started here hides the browser, not just blank
            // ones, and OnNavigatedSetVisible shows it again.
            if (collapseWhileBindableSourceIsBlankPage)
                {
                browser.SetCurrentValue(UIElement.VisibilityProperty, Visibility.Collapsed);
                browser.Navigated += OnNavigatedSetVisible;
                }

            // Only navigate to the URI if is different from the current one (to prevent stealing keyboard focus)
            browser.Navigate(uri);
            }

        // Attached property "CollapseWhileBindableSourceIsBlankPage" definition
        public static readonly DependencyProperty CollapseWhileBindableSourceIsBlankPageProperty = DependencyProperty.RegisterAttached("CollapseWhileBindableSourceIsBlankPage", typeof(bool), typeof(WebBrowserBehavior), new PropertyMetadata(false));

        public static bool GetCollapseWhileBindableSourceIsBlankPage(WebBrowser dependencyObj)
            {
            return (bool)dependencyObj.GetValue(CollapseWhileBindableSourceIsBlankPageProperty);
            }

        public static void SetCollapseWhileBindableSourceIsBlankPage(WebBrowser dependencyObj, bool value)
            {
            dependencyObj.SetValue(CollapseWhileBindableSourceIsBlankPageProperty, value);
            }

        // Event handler to show the browser again once it has navigated to a page other than the blank page
        public static void OnNavigatedSetVisible(object sender, NavigationEventArgs eventArgs)
            {
            WebBrowser browser = sender as WebBrowser;
            if (null == browser)
                return;

            // Example: Navigated for about:blank leaves the browser collapsed and the handler
            // attached; a later Navigated for any other URI makes it visible and removes the
            // handler.
            if (eventArgs.Uri != s_BlankPage)
                {
                browser.SetCurrentValue(UIElement.VisibilityProperty, Visibility.Visible);
                browser.Navigated -= OnNavigatedSetVisible;
                }
            }

        // Private accessors of the IsBrowserLoading attached property
        private static bool GetIsBrowserLoading(WebBrowser dependencyObj)
            {
            // Stays false unless UpdateBindableSourceOnNavigated is on, because only those
            // handlers change it; while it is false, the equal-Source check always applies.
            return (bool)dependencyObj.GetValue(IsBrowserLoadingProperty);
            }

        private static void SetIsBrowserLoading(WebBrowser dependencyObj, bool value)
            {
            dependencyObj.SetValue(IsBrowserLoadingProperty, value);
            }

        // Attached property "IsBrowserLoading" definition 
        private static readonly DependencyProperty IsBrowserLoadingProperty = DependencyProperty.RegisterAttached("IsBrowserLoading", typeof(bool), typeof(WebBrowserBehavior), new PropertyMetadata(false));

        // Attached Property "UpdateBindableSourceOnNavigated" definition
        public static readonly DependencyProperty UpdateBindableSourceOnNavigatedProperty = DependencyProperty.RegisterAttached("UpdateBindableSourceOnNavigated", typeof(bool), typeof(WebBrowserBehavior), new PropertyMetadata(false, OnUpdateBindableSourceOnNavigatedPropertyChange));

        public static bool GetUpdateBindableSourceOnNavigated(WebBrowser dependencyObj)
            {
            return (bool)dependencyObj.GetValue(UpdateBindableSourceOnNavigatedProperty);
            }

        public static void SetUpdateBindableSourceOnNavigated(WebBrowser dependencyObj, bool value)
            {
            dependencyObj.SetValue(UpdateBindableSourceOnNavigatedProperty, value);
            }

        // Hook up or detach navigation event handlers, as needed
        public static void OnUpdateBindableSourceOnNavigatedPropertyChange(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
            {
            WebBrowser browser = dependencyObj as WebBrowser;
            if (null == browser)
                return;

            bool newValue = (bool)eventArgs.NewValue;
            // WPF calls this only when the value really changes, so switching to true subscribes
            // once and switching to false removes both handlers.
            if (newValue)
                {
                browser.Navigating += OnNavigatingUpdateProperties;
                browser.Navigated += OnNavigatedUpdateProperties;
                }
            else
                {
                browser.Navigating -= OnNavigatingUpdateProperties;
                browser.Navigated -= OnNavigatedUpdateProperties;
                }
            }

        // Event handler to update IsLoading property when navigation starts
        public static void OnNavigatingUpdateProperties(object sender, NavigatingCancelEventArgs eventArgs)
            {
            WebBrowser browser = sender as WebBrowser;
            if (null == browser)
                return;

            // Marks a navigation in progress, so a BindableSource change arriving now is navigated
            // even if it equals browser.Source.
            SetIsBrowserLoading(browser, true);
            }

        // Event handler to update IsLoading and BindableSource properties when navigation ends (the source may not reflect the final URL if there were redirects)
        public static void OnNavigatedUpdateProperties(object sender, NavigationEventArgs eventArgs)
            {
            WebBrowser browser = sender as WebBrowser;
            if (null == browser)
                return;

            // The flag is cleared first because the write-back below re-enters
            // OnBindableSourcePropertyChanged, which must see no load in progress. Trace: the
            // binding sets X, the server redirects to Y, Navigated fires, the flag becomes false
            // and BindableSource becomes Y. The callback finds Source equal to Y and returns
            // without navigating, and the two-way binding receives Y.
            SetIsBrowserLoading(browser, false);
            SetBindableSource(browser, browser.Source);
            }
        }
    }
