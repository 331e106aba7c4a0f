using System.Collections.Generic;

namespace CivilDataShortcut.Presentation
{
  /// <summary>
  /// The data-shortcut projects searched for a shortcut, with the project already chosen for each shortcut
  /// (key: shortcut name + source file name)
  /// </summary>
  public class ProjectsWorkset
  {
    public ProjectsWorkset(IEnumerable<DataShortcutProject> projects)
    {
      Projects = new List<DataShortcutProject>(projects);
      PathNameToProjectMap = new Dictionary<string, DataShortcutProject>();
    }

    public List<DataShortcutProject> Projects { get; private set; }

    public Dictionary<string, DataShortcutProject> PathNameToProjectMap { get; private set; }
  }
}
