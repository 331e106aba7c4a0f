namespace ConnectIntegration.Ui.CommonControls
{
  using System.Windows.Controls;

  /// <summary>
  /// Interaction logic for the NoLoginView UI control.
  /// </summary>
  public partial class NoLoginView : UserControl
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="NoLoginView" /> class.
    /// </summary>
    public NoLoginView()
    {
      this.InitializeComponent();
    }
  }
}
