using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace ConnectIntegration.Ui.CommonControls
    {
    /// <summary>
    /// Custom button to support drop down menus on buttons
    /// </summary>
    public class DropDownButton : ContentControl
        {
        /// <summary>
        /// Registers dependency properties and their respective callback functions
        /// </summary>
        static DropDownButton ()
            {
            Type type = typeof (DropDownButton);

            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata (type,
                new FrameworkPropertyMetadata (type));

            IsDropDownOpenProperty = DependencyProperty.Register ("IsDropDownOpen", typeof (bool), type, new
                PropertyMetadata (false, OnIsDropDownOpenChanged));

            MenuItemsSourceProperty = DependencyProperty.Register ("MenuItemsSource", typeof (IEnumerable), typeof
                (DropDownButton));
            }

        /// <summary>
        /// Registers the property as a dependency property.
        /// </summary>
        public static readonly DependencyProperty MenuItemsSourceProperty;

        /// <summary>
        /// Registers the property as a dependency property.
        /// </summary>
        public static readonly DependencyProperty IsDropDownOpenProperty;

        /// <summary>
        /// Shows or hides the menu
        /// </summary>
        public bool IsDropDownOpen
            {
            get
                {
                return (bool) GetValue (IsDropDownOpenProperty);
                }

            set
                {
                SetValue (IsDropDownOpenProperty, value);
                }
            }

        /// <summary>
        /// Gets or sets the collection used to generate the content of the ContextMenu.
        /// </summary>
        public IEnumerable MenuItemsSource
            {
            get
                {
                return (IEnumerable) GetValue (MenuItemsSourceProperty);
                }

            set
                {
                SetValue (MenuItemsSourceProperty, value);
                }
            }

        /// <summary>
        /// Helper function that calls if IsDropDownOpen is toggled
        /// </summary>
        private static void OnIsDropDownOpenChanged (DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
            {
            DropDownButton ddButton = (DropDownButton) dependencyObj;

            bool show = (bool) eventArgs.NewValue;

            if (show)
                ddButton.ShowMenu ();
            else
                ddButton.HideMenu ();
            }

        /// <summary>
        /// Displays the menu and sets up all the item source
        /// </summary>
        private void ShowMenu ()
            {
            InitMenu ();

            m_menu.PlacementTarget = this;
            m_menu.Placement = PlacementMode.Bottom;

            RoutedEventHandler menuClosedHandler = null;
            menuClosedHandler = delegate (object  _sender, RoutedEventArgs  _eventArgs)
                {
                IsDropDownOpen = false;
                m_menu.Closed -= menuClosedHandler;
                };

            m_menu.Closed += menuClosedHandler;

            m_menu.IsOpen = true;
            }

        /// <summary>
        /// Hides the menu
        /// </summary>
        private void HideMenu ()
            {
            if (m_menu == null)
                return;

            m_menu.IsOpen = false;
            }

        /// <summary>
        /// Create menu and bind data to UIElement
        /// </summary>
        private void InitMenu ()
            {
            if (m_menu != null)
                return;

            m_menu = new ContextMenu ();

            Binding binding = new
                Binding ("MenuItemsSource");

            binding.Source = this;

            m_menu.SetBinding (ItemsControl.ItemsSourceProperty, binding);
            }

        private ContextMenu m_menu;
        }
    }
