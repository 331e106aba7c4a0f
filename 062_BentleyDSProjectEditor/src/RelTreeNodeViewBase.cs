/*
 * Builds a lazily filled tree of master documents, projects, data shortcuts and their source
 * drawings. Each node fills _children on the first read of Children and keeps that list until
 * ResetChildren clears it and raises a change. Master, project and data shortcut nodes each make
 * their own DependencyCollector and DatashortcutRelationsViewModel. Most folder-style lister nodes
 * share their parent's view model and filter its FilteredItems. Names and monikers come from
 * Dms.Provider, and HideUsageByVersions on the shared ProjectEditorViewModel drops version
 * entries.
 */
using CivilDataShortcut;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.DSProjectEditor
{
	public class RelTreeNodeViewBase : TreeNodeViewBase
	{
		/// <summary>
		/// Null means not built yet; each Children override fills it on first read and returns the
		/// same list after that, until ResetChildren clears it.
		/// </summary>
		protected List<RelTreeNodeViewBase> _children;

		/// <summary>
		/// Lister nodes copy this reference from their parent, so a node and its folder children
		/// read one shared FilteredItems.
		/// </summary>
		public DatashortcutRelationsViewModel DatashortcutRelationsViewModel { get; set; }
		public ProjectEditorViewModel Pevm { get; set; }
		public string Image { get; set; }

		/// <summary>
		/// Called by the master view after its graph has switched to this node's view model; the
		/// base has nothing to select.
		/// </summary>
		public virtual void SelectSelf()
		{
		}

		public virtual List<RelTreeNodeViewBase> Children
		{
			get
			{
				return _children;
			}
		}

		/// <summary>
		/// Drops the cached children and the collector's dependency map, then raises a change for
		/// Children so a bound tree reads it again and the override rebuilds it.
		/// </summary>
		public void ResetChildren()
		{
			_children = null;
			if (DatashortcutRelationsViewModel != null)
				DatashortcutRelationsViewModel.Collector.ResetDependencyMap();
			OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
		}

		public override bool IsVisible
		{
			get
			{
				// Pevm must be set before this is read; version nodes are hidden only while
				// HideUsageByVersions is on.
				if (Pevm.HideUsageByVersions && IsVersion)
					return false;
				return true;
			}
		}
	}

	public class MasterTreeNodeView : RelTreeNodeViewBase
	{
		public string OdmaId { get; private set; }

		/// <summary>
		/// Finds the projects directly referenced by this master and offers to open those not yet
		/// opened. It then builds a collector from just the referenced projects that are open,
		/// rooted at this master.
		/// </summary>
		public MasterTreeNodeView(ProjectEditorViewModel pevm, string odmaid)
		{
			OdmaId = odmaid;
			var ids = DatashortcutExtenstions.GetOdmaIdsOfUsedProjects(Dms.Provider.References.GetDirectReferences(odmaid).Select(r=>r.Odmaid)).ToList();
			Name = Dms.Provider.DocumentInfo.GetName(odmaid);
			ToolTip = Dms.Provider.DocumentInfo.GetMoniker(odmaid);
			if (!string.IsNullOrEmpty(ObjectVersion))
			{
				// For example, a name "Site.dwg" with version "2" becomes "Site.dwg (2)".
				Name = Name + " (" + ObjectVersion + ")";
				ToolTip = ToolTip + Localisation.Version+" " + ObjectVersion;
			}
			// Runs before the OpenedProjects filter below, which keeps only referenced projects
			// that are open at that point.
			pevm.SuggestOpenNotOpenedProjects(ids, true);
			var collector = new DependencyCollector(pevm.OpenedProjects.Where(op => ids.Contains(op.ProjectModel.Document.OdmaId)).Select(p => p.ProjectModel)) { RootDocumentOdmaid = odmaid };
			this.DatashortcutRelationsViewModel = new DatashortcutRelationsViewModel(collector) { Grouping = Bentley.DSProjectEditor.Grouping.ByMaster };
			Pevm = pevm;
			Image = @"Images\dwg.png";
		}

		/// <summary>
		/// Two fixed folder children, built once; both reuse this node's view model and filter it
		/// by this master's OdmaId.
		/// </summary>
		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
				{
					_children = new List<RelTreeNodeViewBase>() {
						new MasterDatashortcutListerTreeNodeView(this) {
							Name=Localisation.Uses_Data_Shortcut_s_,
							MasterOdmaId = this.OdmaId,
							ToolTip = Localisation.Data_Shortcut_s__referenced_by_this_master
						},
						new MasterProjectsListerTreeNodeView(this) {
							Name=Localisation.Uses_Project_s_,
							MasterOdmaId = this.OdmaId,
							ToolTip=Localisation.Project_s__referenced_by_this_master
						}
					};
				}
				return _children;
			}
		}

		public override void SelectSelf()
		{
			// Selects every row whose master is this document.
			this.DatashortcutRelationsViewModel.Selection = this.DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.MasterOdmaid == OdmaId).ToList();
		}

		protected override string GetObjectVersion()
		{
			return OdmaId.GetVersionName();
		}
	}

	/// <summary>
	/// Lists the data shortcuts one master uses, taken from the parent's view model rather than
	/// from the document provider.
	/// </summary>
	public class MasterDatashortcutListerTreeNodeView : RelTreeNodeViewBase
	{
		public string MasterOdmaId { get; set; }

		public MasterDatashortcutListerTreeNodeView(RelTreeNodeViewBase parent)
		{
			this.DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
			Pevm = parent.Pevm;
			Image = @"Images\folder.png";
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
				{
					_children = new List<RelTreeNodeViewBase>();
					// Distinct removes repeated relation items, and the result is ordered by data
					// shortcut name before nodes are made.
					foreach (var rel in DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.MasterOdmaid == MasterOdmaId).Distinct().OrderBy(rvi => rvi.DataShortcutName))
					{
						if (Pevm.HideUsageByVersions && rel.DsProject.ODMAID.IsVersion())
							continue;
						// A relation with no resolved shortcut still gets a node, built from its
						// project. The constructor gives it an empty name, which the initializer
						// here then overwrites. For project "Road" in folder "Surfaces", the
						// tooltip is the Project__ text, "Road", the version suffix, then nFolder
						// and "Surfaces".
						if (rel.DsInfo.DataShortcut != null)
							_children.Add(new DataShortcutTreeNodeView(this, rel.DsInfo.DataShortcut)
							{
								Name = rel.DataShortcutName,
								ToolTip = Localisation.Project__ +
								rel.DsProject.Name + rel.DsProject.ODMAID.GetVersionSuffix()
								+ (!string.IsNullOrEmpty(rel.DsFolderName) ? Localisation.nFolder + rel.DsFolderName : "")
							});
						else  // Missing datashortcut
							_children.Add(new DataShortcutTreeNodeView(this, rel.DsProject)
							{
								Name = rel.DataShortcutName,
								ToolTip = Localisation.Project__ +
								rel.DsProject.Name + rel.DsProject.ODMAID.GetVersionSuffix()
								+ (!string.IsNullOrEmpty(rel.DsFolderName) ? Localisation.nFolder + rel.DsFolderName : "")
							});
					}
				}
				return _children;
			}
		}
	}

	/// <summary>
	/// Lists the distinct projects that hold shortcuts used by one master, sorted by project name.
	/// </summary>
	public class MasterProjectsListerTreeNodeView : RelTreeNodeViewBase
	{
		public string MasterOdmaId { get; set; }

		public MasterProjectsListerTreeNodeView(RelTreeNodeViewBase parent)
		{
			this.DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
			Pevm = parent.Pevm;
			Image = @"Images\folder.png";
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
				{
					_children = new List<RelTreeNodeViewBase>();
					foreach (var prj in DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.MasterOdmaid == MasterOdmaId).Select(i => i.DsProject).Distinct().OrderBy(pr => pr.Name))
					{
						if (Pevm.HideUsageByVersions && prj.ODMAID.IsVersion())
							continue;
						_children.Add(new ProjectTreeNodeView(this, prj));
					}
				}
				return _children;
			}
		}

	}

	public class ProjectTreeNodeView : RelTreeNodeViewBase
	{
		public CivilDataShortcut.DataShortcutProject DataShortcutProject { get; private set; }
		public DateTime LastChanged { get; private set; }

		public ProjectTreeNodeView(RelTreeNodeViewBase parent, CivilDataShortcut.DataShortcutProject dataShortcutProject):this(parent.Pevm, dataShortcutProject)
		{
		}

		/// <summary>
		/// Only this constructor copies LastChanged from a project view model; the others leave it
		/// at DateTime.MinValue.
		/// </summary>
		public ProjectTreeNodeView(ProjectEditorViewModel pevm, ProjectViewModel vmProject):this(pevm, vmProject.Project)
		{
			LastChanged = vmProject.LastChanged;
		}

		public ProjectTreeNodeView(ProjectEditorViewModel pevm, CivilDataShortcut.DataShortcutProject dataShortcutProject)
		{
			Pevm = pevm;
			DataShortcutProject = dataShortcutProject;
			Name = dataShortcutProject.Name; 
			ToolTip = Dms.Provider.DocumentInfo.GetMoniker(dataShortcutProject.ODMAID); 
      LastChanged = DateTime.MinValue;
			if (!string.IsNullOrEmpty(ObjectVersion))
			{
				Name = Name + " (" + ObjectVersion + ")";
				ToolTip = ToolTip + Localisation.Version + " " + ObjectVersion;
			}

			// Only an opened project gets its own collector and view model; otherwise
			// DatashortcutRelationsViewModel stays null on this node and on the lister children
			// that copy it.
			var prj = Pevm.OpenedProjects.Where(p => p.ProjectModel.Project == dataShortcutProject).Select(p => p.ProjectModel).FirstOrDefault();
			if (prj != null)
			{
				var collector = new DependencyCollector(prj) { RootProject = prj.Project, IncludeNotUsedShortcuts = true, IncludeUsages=false };
				this.DatashortcutRelationsViewModel = new DatashortcutRelationsViewModel(collector) { Grouping = Bentley.DSProjectEditor.Grouping.ByProject };
			}
			Image = @"Images\project.png";
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
				{
					_children = new List<RelTreeNodeViewBase>() {
						new ProjectDatashortcutListerTreeNodeView(this) {
							Name=Localisation.Data_Shortcut_s_,
							DataShortcutProject = this.DataShortcutProject,
							ToolTip = Localisation.Data_Shortcut_s__in_this_project 
						},
						new ProjectSourcesListerTreeNodeView(this) {
							Name=Localisation.Source_Drawing_s_,
							DataShortcutProject = this.DataShortcutProject,
							ToolTip=Localisation.Source_drawing_s__used_by_this_project 
						}
					};
				}
				return _children;
			}
		}

		public override void SelectSelf()
		{
			// Matches rows by project ID rather than by object reference.
			this.DatashortcutRelationsViewModel.Selection = this.DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.DsProject.ID == DataShortcutProject.ID).ToList();
		}

		protected override string GetObjectVersion()
		{
			return DataShortcutProject.ODMAID.GetVersionName();
		}

		public void RefreshNode(ProjectViewModel vmProject)
		{
			// Replaces the collector with one built from the refreshed project model with only
			// RootProject set, then clears the cached children so they rebuild against it.
			this.DatashortcutRelationsViewModel.Collector = new DependencyCollector(vmProject) { RootProject = vmProject.Project };
			ResetChildren();
			LastChanged = vmProject.LastChanged;
		}

	}

	/// <summary>
	/// Lists the project's own shortcuts in name order, read straight from
	/// DataShortcutProject.Items rather than from the view model.
	/// </summary>
	public class ProjectDatashortcutListerTreeNodeView : RelTreeNodeViewBase
	{
		public CivilDataShortcut.DataShortcutProject DataShortcutProject { get; set; }

		public ProjectDatashortcutListerTreeNodeView(RelTreeNodeViewBase parent)
		{
			this.DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
			Pevm = parent.Pevm;
			Image = @"Images\folder.png";
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
				{
					_children = new List<RelTreeNodeViewBase>();
					foreach (var ds in DataShortcutProject.Items.OrderBy(ds => ds.Name))
					{
						_children.Add(new DataShortcutTreeNodeView(this, ds)
						{
							Name = ds.Name,
							ToolTip = Localisation.Project__ + ds.Project.Name + ds.Project.ODMAID.GetVersionSuffix()+ds.FolderUISuffix()
						});
					}
				}
				return _children;
			}
		}
	}

	public class ProjectSourcesListerTreeNodeView : RelTreeNodeViewBase
	{
		public CivilDataShortcut.DataShortcutProject DataShortcutProject { get; set; }

		public ProjectSourcesListerTreeNodeView(RelTreeNodeViewBase parent)
		{
			this.DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
			Pevm = parent.Pevm;
			Image = @"Images\folder.png";
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
          using (new WaitCursor())
          {
            _children = new List<RelTreeNodeViewBase>();
            var noMoniker = new List<string>();
            // First pass: one node per distinct source reference that the provider can name.
            // References without a moniker are kept in noMoniker for the second pass.
            foreach (var odmaid in DataShortcutProject.Items.Where(ds => !string.IsNullOrEmpty(ds.ReferenceODMAID)).Select(ds => ds.ReferenceODMAID).Distinct())
            {
              var sourceName = Dms.Provider.DocumentInfo.GetMoniker(odmaid);
              if (!string.IsNullOrEmpty(sourceName))
              {
                _children.Add(new SourceTreeNodeView(this, odmaid)
                {
                  Name = sourceName.GetFileName() + odmaid.GetVersionSuffix(),
                  ToolTip = Localisation.Data_Shortcut_source__ + sourceName
                });
              }
              else
                noMoniker.Add(odmaid);
            }
            // Second pass: shortcuts with no reference, or whose reference got no moniker, fall
            // back to their relative DWG path and are shown as missing, with an empty id. Distinct
            // works on the path. For example, two shortcuts with unnamed reference B and path
            // "x\b.dwg" give a single missing node named by the short file name.
            foreach (var sourceName in DataShortcutProject.Items.Where(ds => (string.IsNullOrEmpty(ds.ReferenceODMAID) || noMoniker.Contains(ds.ReferenceODMAID)) && !string.IsNullOrEmpty(ds.DWGRelPath)).Select(ds => ds.DWGRelPath).Distinct())
            {
              _children.Add(new SourceTreeNodeView(this, string.Empty)
              {
                Name = DatashortcutExtenstions.GetShortFileName(sourceName, false),
                ToolTip = string.Format(Localisation.Data_Shortcut_source_file__0__is_missing, DatashortcutExtenstions.GetShortFileName(sourceName, false))
              });
            }
            // Nodes from both passes are merged and sorted by display name.
            _children = _children.OrderBy(tnv => tnv.Name).ToList();
          }
				return _children;
			}
		}
	}


	/// <summary>
	/// A null shortcut stands for a missing one. The project argument is then used to find the
	/// opened project for the tooltip.
	/// </summary>
	public class DataShortcutTreeNodeView : RelTreeNodeViewBase
	{
		public DataShortcut DataShortcut { get; private set; }
		public DateTime LastChanged { get; private set; }
		private static DatashortcutTypeToImageConverter imgConv = new DatashortcutTypeToImageConverter();

		public DataShortcutTreeNodeView(RelTreeNodeViewBase parent, DataShortcut ds):this(parent.Pevm, ds, null)
		{
		}

		public DataShortcutTreeNodeView(RelTreeNodeViewBase parent, CivilDataShortcut.DataShortcutProject prj) : this(parent.Pevm, null, prj)
		{
		}

		public DataShortcutTreeNodeView(ProjectEditorViewModel pevm, DatashortcutViewModel dsvm, ProjectViewModel prjvm) : this(pevm, dsvm.DataShortcut, prjvm.Project)
		{
			LastChanged = prjvm.LastChanged;
		}

		public DataShortcutTreeNodeView(ProjectEditorViewModel pevm, DataShortcut ds, CivilDataShortcut.DataShortcutProject prj = null)
		{
			DataShortcut = ds;
			Pevm = pevm;
			Name = ds != null ? ds.Name : "";
			LastChanged = DateTime.MinValue;
			// Looks up the opened project that owns the shortcut, or prj when ds is null. With no
			// match, the tooltip is not set.
			var prjv = Pevm.OpenedProjects.Where(p => p.ProjectModel.Project == (ds != null ? ds.Project : prj)).FirstOrDefault();
			if (prjv != null)
			{
				var prjname = prjv.ProjectModel.Project.Name + prjv.ProjectModel.Document.OdmaId.GetVersionSuffix();
				var sourcePath = ds == null ? string.Empty : "\n"+Localisation.Source_ + prjv.ProjectModel.GetMoniker(ds.ReferenceODMAID) + ds.FolderUISuffix();
				ToolTip = Localisation.Project__ + prjname + sourcePath;
			}
			// The collector spans every opened project, rooted at this one shortcut; for a missing
			// shortcut, the root list is empty.
			var collector = new DependencyCollector(Pevm.OpenedProjects.Select(p=>p.ProjectModel)) {
				RootDatashortcuts = ds == null ? new List<DataShortcut>() : new List<DataShortcut>() { ds },
				IncludeNotUsedShortcuts = true,
			};
			this.DatashortcutRelationsViewModel = new DatashortcutRelationsViewModel(collector) { Grouping = Bentley.DSProjectEditor.Grouping.ByDataShortcut };
			// Missing shortcuts use the image for the Undefined type.
			Image = imgConv.Convert(ds != null ? ds.Type : DataShortcutType.Undefined, typeof(string), null, null) as string;
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
				{
					_children = new List<RelTreeNodeViewBase>();
					if (DataShortcut != null && !string.IsNullOrEmpty(DataShortcut.ReferenceODMAID))
					{
						var sourceName = Dms.Provider.DocumentInfo.GetMoniker(DataShortcut.ReferenceODMAID);
						if (!string.IsNullOrEmpty(sourceName))
						{
							_children.Add(new SourceTreeNodeView(this, DataShortcut.ReferenceODMAID)
							{
								Name = sourceName.GetFileName() + DataShortcut.ReferenceODMAID.GetVersionSuffix(),
								ToolTip = Localisation.Data_Shortcut_source__ + sourceName
							});
						}
					}
					// The relative DWG path is used only when the reference gave no source node,
					// so at most one source node is added. The Usages folder is always added last.
					if (_children.Count == 0 && DataShortcut != null && !string.IsNullOrEmpty(DataShortcut.DWGRelPath))
					{
						_children.Add(new SourceTreeNodeView(this, string.Empty)
						{
							Name = DatashortcutExtenstions.GetShortFileName(DataShortcut.DWGRelPath, false),
							ToolTip = string.Format(Localisation.Data_Shortcut_source_file__0__is_missing, DatashortcutExtenstions.GetShortFileName(DataShortcut.DWGRelPath, false))
						});
					}
					_children.Add(new DataShortcutMastersListerTreeNodeView(this)
					{
						Name = Localisation.Usages,
						DataShortcut = this.DataShortcut,
						ToolTip = Localisation.Master_documents_where_Data_Shortcut_is_referenced
					});
				}
				return _children;
			}
		}

		public override void SelectSelf()
		{
			// The null check inside the filter makes a missing shortcut select no rows.
			this.DatashortcutRelationsViewModel.Selection = this.DatashortcutRelationsViewModel.FilteredItems.Where(ri => DataShortcut != null && ri.DsInfo.Guid == DataShortcut.Guid).ToList();
		}

		protected override string GetObjectVersion()
		{
			return DataShortcut.ReferenceODMAID.GetVersionName();
		}

		public void RefreshNode(ProjectViewModel vmProject)
		{
			// Unlike the project node's refresh, this keeps the existing collector and only
			// rebuilds the children.
			ResetChildren();
			LastChanged = vmProject.LastChanged;
		}
}

	public class DataShortcutMastersListerTreeNodeView : RelTreeNodeViewBase
	{
		public DataShortcut DataShortcut { get; set; }

		public DataShortcutMastersListerTreeNodeView(RelTreeNodeViewBase parent)
		{
			this.DatashortcutRelationsViewModel = parent.DatashortcutRelationsViewModel;
			Pevm = parent.Pevm;
			Image = @"Images\folder.png";
		}

		public override List<RelTreeNodeViewBase> Children
		{
			get
			{
				if (_children == null)
        using (new WaitCursor())
        {
          _children = new List<RelTreeNodeViewBase>();
          // Finds the opened project by the ODMA id of the shortcut's project; when none matches,
          // the list stays empty.
          var prj = Pevm.OpenedProjects.Where(op => op.ProjectModel.Project.ODMAID == DataShortcut?.Project.ODMAID).Select(op => op.ProjectModel).FirstOrDefault();
          if (prj != null)
          {
            // Takes the distinct masters that reference this shortcut's model, sorted by file name
            // plus version suffix. For example, "A.dwg" comes before "B.dwg". Each becomes a full
            // MasterTreeNodeView, which builds its own collector and may offer to open projects.
            foreach (var masterOdmaId in prj.ReferencesToProject.Where(r => r.ModelId == DataShortcut.ModelId).Select(r => r.MasterOdmaid).Distinct().ToList().OrderBy(id => Dms.Provider.DocumentInfo.GetMoniker(id).GetFileName() + id.GetVersionSuffix()))
            {
              _children.Add(new MasterTreeNodeView(Pevm, masterOdmaId));
            }
          }
        }
				return _children;
			}
		}

	}
}
