/*
 * Finds the project that holds a data shortcut, given its name and file name, and caches the
 * answer in the workset's path-name map. With no match it returns null. With one match, or when
 * the caller asks to take the first, it picks that project. Otherwise the user chooses in a form.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CivilDataShortcut.Presentation
{
  public class DataShortcutTools
  {
    public static DataShortcutProject ResolveProject(ProjectsWorkset set, string datashortcutName, string datashortcutFileName, bool silentlyUseFirstMatch)
    {
      // The key is a plain join, so name "ab" with file "c" and name "a" with file "bc" share one
      // cache entry.
      string key = datashortcutName + datashortcutFileName;

      if (set.PathNameToProjectMap.ContainsKey(key))
      {
        return set.PathNameToProjectMap[key];
      }

      List<DataShortcutProject> matches = new List<DataShortcutProject>();

      foreach (DataShortcutProject project in set.Projects)
      {
        if (project.GetDataShortcutByFileNameAndName(datashortcutFileName, datashortcutName) != null)
        {
          matches.Add(project);
        }
      }

      if (matches.Count == 0)
      {
        return null;
      }

      if (silentlyUseFirstMatch || matches.Count == 1)
      {
        set.PathNameToProjectMap.Add(key, matches[0]);
        return matches[0];
      }

      SelectProjectForm form = new SelectProjectForm(LocalizedStrings.SelectProjectToUseForDS, matches);

      if (form.ShowDialog() == DialogResult.OK)
      {
        set.PathNameToProjectMap.Add(key, form.SelectedProject);
        return form.SelectedProject;
      }

      // A cancelled form caches nothing, so the next call asks again.
      return null;
    }
  }
}
