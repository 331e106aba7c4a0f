// Stand-in for DevComponents DotNetBar's DataGridViewX (added by H20 for 082's design-check form): a plain
// Windows Forms DataGridView.
namespace DevComponents.DotNetBar.Controls
{
    public class DataGridViewX : System.Windows.Forms.DataGridView
    {
    }
}
