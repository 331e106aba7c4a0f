/*
 * WPF control that hosts a WebBrowser inside its template's PART_WebBrowserContainer and shows the
 * page given by PortalUri. Setting PortalUri first loads a blank page and goes to the real address
 * only once that blank load completes, and each document gets the error-suppressing script on
 * Navigated. Navigation events drive two read-only status properties and write each new target
 * back into PortalUri, guarded by a flag so that write does not start another navigation. Nothing
 * navigates until OnApplyTemplate has created the browser.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;


namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
{
    /// <summary>
    /// This class implements a WPF control that hosts a Web browser and exposes and implicitly loads the Connect portal into the browser.
    /// All properties in this class should use dependency properties to enable data binding to them and to be compatible with WPF control infrastrucure.
    /// For an introduction to dependancy properties see http://msdn.microsoft.com/en-us/library/ms750428.aspx .
    /// </summary>
    public class PortalBrowser : ContentControl
    {
        #region Construction

        /// <summary>
        /// Static ctor.
        /// Registers the default style key and the dependency properties.
        /// </summary>
        static PortalBrowser()
        {
            // style and template changes 
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata( typeof( PortalBrowser ),
                                                                         new FrameworkPropertyMetadata( typeof( PortalBrowser ) ) );

            PortalUriProperty = DependencyProperty.Register( "PortalUri",
                                                             typeof( Uri ),
                                                             typeof( PortalBrowser ),
                                                             new PropertyMetadata( null, OnPortalUriPropertyChanged ) );
            // Both status properties can only be read from outside, because their coerce callbacks
            // reject any value that differs from the matching private field.
            IsNavigatingProperty = DependencyProperty.Register( "IsNavigating",
                                                                typeof( bool ),
                                                                typeof( PortalBrowser ),
                                                                new PropertyMetadata() { CoerceValueCallback = IsNavigatingCoerceValueCallback } );
            IsNavigatingToPortalUriProperty = DependencyProperty.Register( "IsNavigatingToPortalUri",
                                                                           typeof( bool ),
                                                                           typeof( PortalBrowser ),
                                                                           new PropertyMetadata() { CoerceValueCallback = IsNavigatingToPortalUriCoerceValueCallback } );
        }

        #endregion

        #region PortalUri property

        [Description( "URL to the portal Web page to display." )]
        public static readonly DependencyProperty PortalUriProperty;
        public Uri PortalUri
        {
            get { return (Uri)GetValue( PortalUriProperty ); }
            set { SetValue( PortalUriProperty, value ); }
        }

        /// <summary>
        /// Skips navigation when the browser doesn't exist yet, since OnApplyTemplate navigates to
        /// the current value later. It also skips when the change came from SetPortalUri inside a
        /// navigation event.
        /// </summary>
        private static void OnPortalUriPropertyChanged( DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs )
        {
            PortalBrowser owner = dependencyObj as PortalBrowser;
            if( null == owner )
            {
                return;
            }

            if( null == owner.m_webBrowser )
            {
                return;
            }

            if( owner.m_isSettingPortalUriProperty )
            {
                return;
            }

            owner.NavigateToPortal( owner.PortalUri );
        }

        private void SetPortalUri( Uri portalUri )
        {
            m_isSettingPortalUriProperty = true;
            // SetCurrentValue changes the value without replacing a binding on PortalUri. The flag
            // around it keeps OnPortalUriPropertyChanged from navigating again to the address the
            // browser is already loading.
            SetCurrentValue( PortalUriProperty, portalUri );
            m_isSettingPortalUriProperty = false;
        }
        #endregion

        #region IsNavigating property

        [Description( "Control switches this property to TRUE when the internal web browser is navigating to anywhere." )]
        public static readonly DependencyProperty IsNavigatingProperty;
        public bool IsNavigating
        {
            get { return (bool)GetValue( IsNavigatingProperty ); }
        }

        private static object IsNavigatingCoerceValueCallback( DependencyObject dependencyObj, object value )
        {
            PortalBrowser ctl = dependencyObj as PortalBrowser;
            if( null == ctl )
            {
                return value;
            }

            // Returning UnsetValue from a coerce callback makes WPF keep the current value. An
            // outside SetValue of true while m_isNavigating is false is therefore discarded, and
            // only SetIsNavigating, which updates the field first, gets through.
            if( (value is bool) && ( ( (bool)value ) == ctl.m_isNavigating ) )
            {
                // expected condition
                return value;
            }

            return DependencyProperty.UnsetValue;
        }

        private void SetIsNavigating( bool value )
        {
            // The field must be set before SetCurrentValue because the coerce callback compares
            // the incoming value against it.
            m_isNavigating = value;
            SetCurrentValue( IsNavigatingProperty, value );
        }
        #endregion

        #region IsNavigatingToPortalUri property

        [Description( "Control switches this property to TRUE when the internal web browser is navigating to the PortalUri." )]
        public static readonly DependencyProperty IsNavigatingToPortalUriProperty;
        public bool IsNavigatingToPortalUri
        {
            get { return (bool)GetValue( IsNavigatingToPortalUriProperty ); }
        }

        private static object IsNavigatingToPortalUriCoerceValueCallback( DependencyObject dependencyObj, object value )
        {
            PortalBrowser ctl = dependencyObj as PortalBrowser;
            if( null == ctl )
            {
                return value;
            }

            if( ( value is bool ) && ( (bool)value == ctl.m_isNavigatingToPortalUri ) )
            {
                // expected condition
                return value;
            }

            return DependencyProperty.UnsetValue;
        }

        private void SetIsNavigatingToPortalUri( bool value )
        {
            // Set to true just before the queued portal address is loaded, and cleared in
            // OnNavigated when the next navigation finishes.
            m_isNavigatingToPortalUri = value;
            SetCurrentValue( IsNavigatingToPortalUriProperty, value );
        }

        #endregion

        #region Control

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if( null == this.Template )
            {
                return;
            }

            // Without this named part no browser is created, and PortalUri changes have no effect
            // because m_webBrowser stays null.
            var containerControl = this.Template.FindName( "PART_WebBrowserContainer", this ) as ContentControl;
            if( null == containerControl )
            {
                return;
            }

            // Ensure the WebBrowser control renders with the latest Internet Explorer engine.
            WebBrowserEmulationFix.Install();

            // A new browser is created for each applied template, and its navigation handlers are
            // attached before it is placed into the container.
            m_webBrowser = new WebBrowser();
            m_webBrowser.Navigating += OnNavigating;
            m_webBrowser.Navigated += OnNavigated;
            containerControl.Content = m_webBrowser;

            // browser navigates to a Blank Page even if PortalUri is null, but don't load twice
            NavigateToPortal( PortalUri );
        }

        private WebBrowser m_webBrowser = null;
        private bool m_isNavigating = false;
        private bool m_isNavigatingToPortalUri = false;
        private bool m_isSettingPortalUriProperty = false; // suppress OnPortalUriPropertyChanged handler while itsetting it internally


        private void OnNavigating( object sender, System.Windows.Navigation.NavigatingCancelEventArgs eventArgs )
        {
            // the portal script print javascript href links ("javascript:window.print()") and load web pages late -
            // ignore their requests
            if( (null != eventArgs.Uri)
                && (eventArgs.Uri.Scheme.StartsWith( "javascript", StringComparison.InvariantCultureIgnoreCase ) ) )
            {
                return;
            }

            // Every other navigation, including links followed inside the page, is written back
            // into PortalUri, so the property reflects the page being loaded.
            SetIsNavigating( true );
            SetPortalUri( eventArgs.Uri );
        }

        private void OnNavigated( object sender, System.Windows.Navigation.NavigationEventArgs eventArgs )
        {
            SetIsNavigating( false );
            SetIsNavigatingToPortalUri( false );

            // Every newly loaded document, the blank preload included, gets the onerror script as
            // soon as its navigation finishes.
            JavaScriptErrorSuppressor.Enable( m_webBrowser.Document );
        }

        private void NavigateToPortal( Uri portalUri )
        {
            if( null == m_webBrowser )
            {
                return;
            }

            // Detaching first keeps the handler from being attached twice when a new address
            // arrives before the previous blank load completes. The newest address then replaces
            // the queued one.
            m_webBrowser.LoadCompleted -= OnBlankPageLoadCompleted; // remove unfinished blank page load
            m_queuedPortalUri = portalUri;

            // To prevent WPF from intercepting and suppressing MSHTML errors (https://connect.microsoft.com/VisualStudio/feedback/details/783501/wpf-webbrowser-swallowes-hresult-exceptions)
            // in .NET 4 we are going to preload a local empty page instead of the PortalUri.
            // This ensures more flexible error suppression via JavaScript.
            m_webBrowser.LoadCompleted += OnBlankPageLoadCompleted;
            // A null Uri loads an empty page, and OnBlankPageLoadCompleted then continues to the
            // queued address.
            m_webBrowser.Navigate( (Uri)null );
        }

        private void OnBlankPageLoadCompleted( object sender, System.Windows.Navigation.NavigationEventArgs eventArgs )
        {
            // A LoadCompleted with a non-null Uri belongs to another page, so the handler stays
            // attached and keeps waiting for the blank page.
            if( null != eventArgs.Uri )
            {
                return;
            }

            m_webBrowser.LoadCompleted -= OnBlankPageLoadCompleted;
            // With a null PortalUri the browser stays on the blank page. For a set address the
            // steps run: blank load completes, IsNavigatingToPortalUri becomes true,
            // Navigate(address) runs, and Navigated then sets both status flags back to false.
            if( null != m_queuedPortalUri )
            {
                SetIsNavigatingToPortalUri( true );
                m_webBrowser.Navigate( m_queuedPortalUri );
                m_queuedPortalUri = null;
            }
        }

        /// <summary>
        /// Holds the address waiting for the blank preload to finish, and is null when nothing is
        /// pending.
        /// </summary>
        private Uri m_queuedPortalUri = null;
        #endregion
    }
}
