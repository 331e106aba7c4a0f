/*
 * A usage-tree branch under a source document that lists as children every data shortcut in the
 * opened projects whose ReferenceODMAID equals OdmaId, sorted by name. It shares its parent's
 * relations view model and editor view model. OdmaId must be set before Children is first read.
 */
using CivilDataShortcut;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Класс, описывающий перечень DS, созданных с участием документа. 
    /// Ветви дерева использования
    /// </summary>
    public class SourceDatashortcutsListerTreeNodeView : RelTreeNodeViewBase
    {
        public SourceDatashortcutsListerTreeNodeView(RelTreeNodeViewBase parent)
        {
            DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
            Pevm = parent.Pevm;
            Image = "Images\\folder.png";
        }

        public string OdmaId { get; set; }

        public override List<RelTreeNodeViewBase> Children
        {
            get
            {
                // The list is built on first access and cached. Projects opened or changed later
                // are not reflected while _children is non-null.
                if (_children == null)
                {
                    _children = new List<RelTreeNodeViewBase>();
                    var dsList = new List<DataShortcut>();
                    foreach (var pvm in Pevm.OpenedProjects.Select(op => op.ProjectModel))
                    {
                        // When HideUsageByVersions is on, projects whose document is a version are
                        // skipped. When it is off, every opened project is searched.
                        if (!Pevm.HideUsageByVersions || !DatashortcutExtenstions.IsVersion(pvm.Document.OdmaId))
                            dsList.AddRange(pvm.Project.Items.Where(ds => ds.ReferenceODMAID == OdmaId));
                    }

                    foreach (var ds in dsList.OrderBy(ds => ds.Name))
                    {
                        // The tooltip joins the project name, its version suffix and the folder
                        // suffix of the shortcut.
                        _children.Add(new DataShortcutTreeNodeView(this, ds) {Name = ds.Name, ToolTip = Localisation.Project__ + ds.Project.Name + DatashortcutExtenstions.GetVersionSuffix(ds.Project.ODMAID) + DatashortcutExtenstions.FolderUISuffix(ds)});
                    }
                }

                return _children;
            }
        }
    }
}
