/*
 * A usage-tree node for one source document, identified by its ODMA id. An empty id gives a
 * broken-document icon, no name and no children. Otherwise the constructor asks the DMS for the
 * documents that reference this one and offers to open projects that are not yet open. It then
 * builds a DependencyCollector over the opened projects, rooted at this document, and wraps it in
 * a relations view model grouped by source. Children holds two lister nodes, one for the projects
 * that use the document and one for its shortcuts. SelectSelf selects the relation items from this
 * source.
 */
using CivilDataShortcut;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Класс, описывающий документ, как узел дерева использования
    /// </summary>
    public class SourceTreeNodeView : RelTreeNodeViewBase
    {
        public SourceTreeNodeView(RelTreeNodeViewBase parent, string odmaId)
            : this(parent.Pevm, odmaId)
        {
            // The chained constructor runs first and creates a relations view model whenever the
            // id is non-empty. The parent's view model is therefore taken only for an empty id.
            if (DatashortcutRelationsViewModel == null && parent != null)
            {
                DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
            }
        }

        public SourceTreeNodeView(ProjectEditorViewModel pevm, string odmaId)
        {
            OdmaId = odmaId;
            Pevm = pevm;

            Image = string.IsNullOrEmpty(OdmaId) ? "Images\\dwg_broken.png" : "Images\\dwg.png";
            if (!string.IsNullOrEmpty(OdmaId))
            {
                // SuggestOpenNotOpenedProjectsOfCurrentDocument
                var references = Dms.Provider.References.GetReferencesTo(OdmaId);
                // Master documents of the references are turned into the ODMA ids of the projects
                // that use them.
                var projectOdmaidList = DatashortcutExtenstions.GetOdmaIdsOfUsedProjects(references.Select(r => r.MasterOdmaid));
                // This runs before OpenedProjects is read just below, so the collector sees the
                // project list as it stands after this call.
                Pevm.SuggestOpenNotOpenedProjects(projectOdmaidList, true);

                var dc = new DependencyCollector(Pevm.OpenedProjects.Select(op => op.ProjectModel))
                {
                    RootDocumentOdmaid = OdmaId,
                    IncludeNotUsedShortcuts = true,
                    IncludeUsages = false
                };
                // This node owns a new relations view model, which its lister children copy from
                // it.
                DatashortcutRelationsViewModel = new DatashortcutRelationsViewModel(dc) {Grouping = Grouping.BySource};

                Name = Dms.Provider.DocumentInfo.GetName(odmaId);
                ToolTip = Dms.Provider.DocumentInfo.GetMoniker(odmaId);
                // A non-empty version is added in parentheses to Name and after the localised
                // "Version" text to the tooltip.
                if (!string.IsNullOrEmpty(ObjectVersion))
                {
                    Name += $" ({ObjectVersion})";
                    ToolTip += Localisation.Version + " " + ObjectVersion;
                }
            }
        }

        public string OdmaId { get; private set; }

        public override List<RelTreeNodeViewBase> Children
            {
            get
            {
                if (_children == null)
                {
                    _children = new List<RelTreeNodeViewBase>();
                    // Both listers get the same OdmaId, so they search for the same
                    // ReferenceODMAID values.
                    if (!string.IsNullOrEmpty(OdmaId))
                    {
                        var userProjectsLister = new SourceProjectsListerTreeNodeView(this)
                            {
                                Name = Localisation.Used_in_Projects_s_, OdmaId = OdmaId, ToolTip = Localisation.Project_s__where_source_document_is_used
                            };
                        _children.Add(userProjectsLister);

                        var datashortcutsLister = new SourceDatashortcutsListerTreeNodeView(this)
                            { Name = Localisation.Contains_Data_Shortcut_s_, OdmaId = OdmaId, ToolTip = Localisation.Data_Shortcut_s__created_from_this_source_document };
                        _children.Add(datashortcutsLister);
                    }
                }
                return _children;
            }
        }

        public override void SelectSelf()
        {
            // The selection is replaced by the filtered relation items whose SourceOdmaid equals
            // this node's id. It becomes empty when none match.
            DatashortcutRelationsViewModel.Selection = DatashortcutRelationsViewModel.FilteredItems
                .Where(ri => ri.SourceOdmaid == OdmaId).ToList();
        }

        protected override string GetObjectVersion()
        {
            // The version name for this node's OdmaId.
            return DatashortcutExtenstions.GetVersionName(OdmaId);
        }
    }
}
