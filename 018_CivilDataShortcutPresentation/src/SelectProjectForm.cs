/*
 * Modal picker that lists project names in a ListBox in the same order as the given list, then
 * maps the selected row back to that list by index. OK, Enter or a double click accept the choice;
 * Cancel or Escape dismiss the dialog.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CivilDataShortcut.Presentation
{
  /// <summary>
  /// Lets the user pick one of several data-shortcut projects
  /// </summary>
  public class SelectProjectForm : Form
  {
    private readonly ListBox _list = new ListBox { Dock = DockStyle.Fill };
    private readonly List<DataShortcutProject> _projects;

    public SelectProjectForm(string title, List<DataShortcutProject> projects)
    {
      _projects = projects;
      Text = title;
      StartPosition = FormStartPosition.CenterParent;
      foreach (DataShortcutProject project in projects)
        _list.Items.Add(project.Name);
      // Preselecting the first row lets OK return a project straight away. With an empty list no
      // row is selected, so SelectedProject stays null.
      if (_list.Items.Count > 0) _list.SelectedIndex = 0;
      _list.DoubleClick += (s, e) => { DialogResult = DialogResult.OK; };

      var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Right };
      var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Right };
      var buttons = new Panel { Dock = DockStyle.Bottom, Height = 30 };
      buttons.Controls.Add(ok);
      buttons.Controls.Add(cancel);
      Controls.Add(_list);
      Controls.Add(buttons);
      AcceptButton = ok;
      CancelButton = cancel;
    }

    public DataShortcutProject SelectedProject
    {
      get { return _list.SelectedIndex < 0 ? null : _projects[_list.SelectedIndex]; }
    }
  }
}
