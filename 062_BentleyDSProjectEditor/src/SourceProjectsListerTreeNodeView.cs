/*
 * A usage-tree branch that lists the opened projects holding a data shortcut whose ReferenceODMAID
 * equals OdmaId, as project nodes sorted by name. It is built on first read of Children and cached
 * after that. It inherits its relations and editor view models from its parent.
 */
using CivilDataShortcut;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Класс, описывающий перечень проектов, в которых используется документ. 
    /// Ветви дерева использования
    /// </summary>
    public class SourceProjectsListerTreeNodeView : RelTreeNodeViewBase
    {
        public SourceProjectsListerTreeNodeView(RelTreeNodeViewBase parent)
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
                if (_children == null)
                {
                    _children = new List<RelTreeNodeViewBase>();
                    var dsList = new List<DataShortcut>();
                    foreach (var pvm in Pevm.OpenedProjects.Select(op => op.ProjectModel))
                    {
                        // Version projects are left out only while HideUsageByVersions is set.
                        if (!Pevm.HideUsageByVersions || !DatashortcutExtenstions.IsVersion(pvm.Document.OdmaId))
                            dsList.AddRange(pvm.Project.Items.Where(ds => ds.ReferenceODMAID == OdmaId));
                    }

                    // Distinct collapses several shortcuts into one node per project. For example,
                    // three matching shortcuts from two projects give two children.
                    foreach (var project in dsList.Select(ds => ds.Project).Distinct().OrderBy(p => p.Name))
                    {
                        var prTn = new ProjectTreeNodeView(this, project);
                        _children.Add(prTn);
                    }
                }

                return _children;
            }
        }
    }
}
