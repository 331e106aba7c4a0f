/*
 * Code-behind for the publish dialog, whose DataContext is a PublishVM. OK and From disk both
 * close the dialog with a true result, and From disk also sets FromDiskSelected, so the caller
 * tells the two apart by that flag.
 */
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Windows;
using System.Windows.Interop;

namespace PwdiProjectPresentation.Browsers
{
   /// <summary>
   /// Interaction logic for PublishDialog.xaml
   /// </summary>
   public partial class PublishDialog : Window
   {
      public PublishDialog(IntPtr handle)
      {
         // Owns the dialog by a native window handle and falls back to the main window's handle
         // when given zero, so the dialog stays on top of its host.
         var wih = new WindowInteropHelper(this)
         {
            Owner = (handle == IntPtr.Zero ? ProjectBrowserViewModel.MainWindow : handle)
         };
         InitializeComponent();
         SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
      }

      private void Ok_Click(object sender, RoutedEventArgs e)
      {
         DialogResult = true;
         Close();
      }
      private void Cancel_Click(object sender, RoutedEventArgs e)
      {
         // Closing without setting DialogResult makes ShowDialog return false.
         Close();
      }

      public PublishVM PublishVM
      {
         get
         {
            return DataContext as PublishVM;
         }
         set
         {
            DataContext = value;
         }
      }


      private void FromDisk_Click(object sender, RoutedEventArgs e)
      {
         // Set before DialogResult, so the flag is already in place when ShowDialog returns true.
         PublishVM.FromDiskSelected = true;
         DialogResult = true;
         Close();
      }
   }
}
