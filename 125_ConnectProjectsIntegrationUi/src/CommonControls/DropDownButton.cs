/*
 * A content control that opens a context menu below itself when IsDropDownOpen becomes true and
 * closes it when the property becomes false. The menu is created on first open and binds its items
 * to MenuItemsSource. When the menu closes, a one-shot Closed handler sets IsDropDownOpen back to
 * false, which keeps the property in step with the menu.
 */
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace ConnectProjectsIntegration.Ui.CommonControls
{
    public class DropDownButton : ContentControl
    {
        public static readonly DependencyProperty IsDropDownOpenProperty =
            DependencyProperty.Register("IsDropDownOpen", typeof(bool), typeof(DropDownButton),
            new PropertyMetadata(false, OnIsDropDownOpenChanged));
        public static readonly DependencyProperty MenuItemsSourceProperty =
            DependencyProperty.Register("MenuItemsSource", typeof(IEnumerable), typeof(DropDownButton));

        /// <summary>
        /// Makes the default style key this type, so a theme style for DropDownButton supplies its
        /// template.
        /// </summary>
        static DropDownButton()
        {
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(
                typeof(DropDownButton), new FrameworkPropertyMetadata(typeof(DropDownButton)));
        }

        public bool IsDropDownOpen
        {
            get { return (bool)GetValue(IsDropDownOpenProperty); }
            set { SetValue(IsDropDownOpenProperty, value); }
        }

        public IEnumerable MenuItemsSource
        {
            get { return (IEnumerable)GetValue(MenuItemsSourceProperty); }
            set { SetValue(MenuItemsSourceProperty, value); }
        }

        private static void OnIsDropDownOpenChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
        {
            DropDownButton sender = (DropDownButton)dependencyObj;
            bool newValue = (bool)eventArgs.NewValue;
            if (newValue)
            {
                sender.ShowMenu();
            }
            else
            {
                sender.HideMenu();
            }
        }

        private void ShowMenu()
        {
            this.InitMenu();

            m_menu.PlacementTarget = this;
            m_menu.Placement = PlacementMode.Bottom;

            // Declared before it is assigned so the lambda can unsubscribe itself; without that,
            // each open would add another handler to the reused menu.
            RoutedEventHandler menuClosedHandler = null;
            menuClosedHandler = (_sender, _eventArgs) =>
            {
                // Resetting the property runs the change callback again, which calls HideMenu on a
                // menu that has already closed.
                this.IsDropDownOpen = false;
                m_menu.Closed -= menuClosedHandler;
            };
            m_menu.Closed += menuClosedHandler;

            m_menu.IsOpen = true;
        }

        private void HideMenu()
        {
            // Closing before any open has created the menu does nothing.
            if (null == m_menu) return;
            m_menu.IsOpen = false;
        }

        private void InitMenu()
        {
            if (null != m_menu) return;

            m_menu = new ContextMenu();

            // Binding to this control, rather than copying the value, keeps the menu items in step
            // with later changes to MenuItemsSource.
            var menuItemsSource = new Binding("MenuItemsSource");
            menuItemsSource.Source = this;
            m_menu.SetBinding(ContextMenu.ItemsSourceProperty, menuItemsSource);
        }

        /// <summary>
        /// Null until the first ShowMenu, then reused for every later open.
        /// </summary>
        private ContextMenu m_menu;
    }
}
