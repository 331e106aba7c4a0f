/*
 * Shows an MvModel as a modal message box and returns the pressed button as a MessageBoxResult.
 * Show builds the window, binds the model as DataContext and blocks in ShowDialog. Each button
 * handler records its result before closing, and Show reads that result afterwards.
 */
using System;
using System.Windows;
using System.Windows.Input;
using ZalteRenPresentation;

namespace ProjectPlugin.Utils
{
  /// <summary>
  /// Interaction logic for MessageWindow.xaml
  /// </summary>
  public partial class MessageWindow : Window
  {
    private MessageBoxResult MessageBoxResult { get; set; }

    public MessageWindow()
    {
      InitializeComponent();

      // Once loaded, focus moves to the next focusable element, so the keyboard works without a
      // click.
      Loaded += ( sender, e ) =>
      {
        InvalidateVisual();
        MoveFocus( new TraversalRequest( FocusNavigationDirection.Next ) );
      };

      PreviewKeyDown += ( sender, e ) =>
      {
        // Escape closes the window without recording a result.
        if( e.Key == Key.Escape )
        {
          e.Handled = true;
          this.Close();
        }
      };

      SourceInitialized += ( x, y ) =>
      {
        WindowExtensions.HideMinimizeAndMaximizeButtons( this );
      };
    }
    public static MessageBoxResult Show( MvModel model )
    {
      try
      {
        MessageWindow w = new MessageWindow();
        if( model.Owner != null )
          w.Owner = model.Owner;
        else
        {
          // Without an explicit owner, the dialog is centered on the screen when the main window
          // is maximized and on its owner otherwise.
          if( WindowOptions.IsWindowMaximized( new System.Windows.Interop.WindowInteropHelper( w ) { Owner = Application.MainWindow }.Owner ) )
            w.WindowStartupLocation = WindowStartupLocation.CenterScreen;
          else
            w.WindowStartupLocation = WindowStartupLocation.CenterOwner;
        }
        w.DataContext = model;
        bool? result;
        using( new ChangeCursor( System.Windows.Input.Cursors.Arrow ) ) { result = w.ShowDialog(); }
        // For example, pressing Escape on a YesNoCancel box leaves the result at None, so Show
        // returns Cancel.
        if( !result.HasValue || w.MessageBoxResult == MessageBoxResult.None )
        {
          if( model.Buttons == System.Windows.MessageBoxButton.YesNo )
            return MessageBoxResult.No;
          return MessageBoxResult.Cancel;
        }
        return w.MessageBoxResult;
      }
      catch( Exception )
      {
        // Any failure while creating or showing the window is reported as Cancel.
        return MessageBoxResult.Cancel;
      }
    }

    private void okBtn_Click( object sender, RoutedEventArgs e )
    {
      MessageBoxResult = MessageBoxResult.OK;
      // The result is stored first. Setting DialogResult throws when the window was not opened
      // with ShowDialog, so that error is swallowed and Close still shuts the window.
      try
      {
        this.DialogResult = true;
      }
      catch
      {
      }
      Close();
    }

    private void yesBtn_Click( object sender, RoutedEventArgs e )
    {
      MessageBoxResult = MessageBoxResult.Yes;
      try
      {
        this.DialogResult = true;
      }
      catch
      {
      }
      Close();
    }

    private void noBtn_Click( object sender, RoutedEventArgs e )
    {
      MessageBoxResult = MessageBoxResult.No;
      try
      {
        this.DialogResult = false;
      }
      catch
      {
      }
      Close();
    }

    private void cancelBtn_Click( object sender, RoutedEventArgs e )
    {
      MessageBoxResult = MessageBoxResult.Cancel;
      try
      {
        this.DialogResult = false;
      }
      catch
      {
      }
      Close();
    }
  }
}
