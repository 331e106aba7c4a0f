/*
 * A settings dialog owned through a native window handle and backed by a SettingsViewModel. OK
 * applies that model's settings and returns true. The file also holds a sorted printer list for
 * bindings and a plain name and source-type pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Resources;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Commands;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for SettingsControl.xaml
    /// </summary>
    public partial class SettingsControl : Window
    {
        WindowInteropHelper helper;
        public SettingsViewModel SettingsVM;
               
        public SettingsControl(IntPtr mainWindow, bool projectCanBeHostedOnShare)
        {
            helper = new WindowInteropHelper(this);
            helper.Owner = mainWindow;          
            // The dialog is centered on the screen when the owner is maximized, and otherwise on
            // the owner.
            if (WindowOptions.IsWindowMaximized(mainWindow))
            {
                this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
            }
            else
            {
                this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            }
            SettingsVM = new SettingsViewModel();
            SettingsVM.ProjectCanBeHostedOnShare = projectCanBeHostedOnShare;
            // The view model is created and set as DataContext before InitializeComponent, so the
            // XAML bindings resolve at construction.
            this.DataContext = SettingsVM;
           
          
            InitializeComponent();
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            // Settings are applied only on OK; closing any other way leaves them unapplied.
            this.SettingsVM.ApplySettings();
            this.DialogResult = true;
            Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ((SettingsControl)this).RemoveIcon();
        }     
    }

    public class ProjectSettingsSources
    {
        public static List<string> Printers
        {
            get
            {
                // With no observer, the printer list is empty instead of throwing. Otherwise the
                // supported printers are sorted with the default string comparer.
                if (ObservableCommand.Observer == null)
                {
                    return new List<string>();
                }
                return ObservableCommand.Observer.SupportedPrinters.OrderBy(itm => itm).ToList();
            }
        }
    }

    public class DefSourceItem
    {
        public string Name
        {
            get;
            set;
        }
        public SourceType SourceType
        {
            get;
            set;
        }
    }
}
