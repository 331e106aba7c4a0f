using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Bentley.ProjectWise.ConnectIntegration.CommonControls
{
    /*=====================================================================================**//**
    * This control shows a button that, when clicked (or more precisely, its DropDownButton.IsDropDownOpen
    * property is set to true), shows a context drop-down menu with items.
    * This drop-down menu will get its items from the DropDownButton.MenuItemsSource property.
    * The instance on this control that will receive the commands triggered by the menu items
    * should be set through DropDownButton.MenuCommandTarget property if bindings are being used.
    * Alternatively, if commands are being set in XAML (i.e. the Command property of the menu item has
    * not been set from code behind or databinding), then the command target will not be used.
    +===============+===============+===============+===============+===============+======*/
#pragma warning disable BE1006 // Dependency properties must be public fields.
    public class DropDownButton : ContentControl
    {
        public static readonly DependencyProperty MenuItemsSourceProperty;
        public static readonly DependencyProperty IsDropDownOpenProperty;

        private ContextMenu m_menu;

        static DropDownButton()
#pragma warning restore BE1006 // Dependency properties must be public fields.
        {
            DefaultStyleKeyProperty.OverrideMetadata(
                    typeof(DropDownButton),
                    new FrameworkPropertyMetadata(typeof(DropDownButton)
                )
            );

            IsDropDownOpenProperty = DependencyProperty.Register("IsDropDownOpen", typeof(bool), typeof(DropDownButton),
                new PropertyMetadata(false, OnIsDropDownOpenChanged));
            MenuItemsSourceProperty = DependencyProperty.Register("MenuItemsSource", typeof(IEnumerable), typeof(DropDownButton));
        }

        /*---------------------------------------------------------------------------------**//**
        * This property holds and updates the visibility status of the drop-down menu.
        * 
        * @returns The visibility status of the drop-down menu.
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        public bool IsDropDownOpen
        {
            get { return (bool)GetValue(IsDropDownOpenProperty); }
            set { SetValue(IsDropDownOpenProperty, value); }
        }

        /*---------------------------------------------------------------------------------**//**
        * This property should hold a list of UI elements, which can be bound to
        * System.Windows.Controls.MenuItem.
        * 
        * @returns A list of UI elements representing the drop-down menu's items.
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        public IEnumerable MenuItemsSource
        {
            get { return (IEnumerable)GetValue(MenuItemsSourceProperty); }
            set { SetValue(MenuItemsSourceProperty, value); }
        }

        /*---------------------------------------------------------------------------------**//**
        * This method is called when IsDropDownOpenProperty changes and shows or hides the
        * drop-down menu accordingly.
        * 
        * @param dependencyObj
        * @param eventArgs
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        private static void OnIsDropDownOpenChanged(DependencyObject dependencyObj, DependencyPropertyChangedEventArgs eventArgs)
        {
            var menu = (DropDownButton)dependencyObj;
            var isOpen = (bool)eventArgs.NewValue;
            if (isOpen)
            {
                menu.ShowMenu();
            }
            else
            {
                menu.HideMenu();
            }
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        private void ShowMenu()
        {
            InitMenu();

            m_menu.PlacementTarget = this;
            m_menu.Placement = PlacementMode.Bottom;

            RoutedEventHandler menuClosedHandler = null;
            menuClosedHandler = (_sender, _eventArgs) =>
            {
                this.IsDropDownOpen = false;
                m_menu.Closed -= menuClosedHandler;
            };
            m_menu.Closed += menuClosedHandler;

            m_menu.IsOpen = true;
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        private void HideMenu()
        {
            if (null == m_menu)
                return;

            m_menu.IsOpen = false;
        }

        /*---------------------------------------------------------------------------------**//**
        * @bsimethod
        +---------------+---------------+---------------+---------------+---------------+------*/
        private void InitMenu()
        {
            if (null != m_menu)
                return;

            m_menu = new ContextMenu();
            var itemsSourceBinding = new Binding("MenuItemsSource");
            itemsSourceBinding.Source = this;
            m_menu.SetBinding(ItemsControl.ItemsSourceProperty, itemsSourceBinding);
        }
    }
}
