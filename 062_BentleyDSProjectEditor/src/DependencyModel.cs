/*
 * Builds the rows of a dependency map that links master documents, the data shortcuts they use,
 * and the source documents those shortcuts point to, across one or more project view models.
 * DependencyMapItems builds the rows on first read and caches them until ResetDependencyMap, so
 * the Root filters and Include flags must be set before reading, or the cache reset after changing
 * them. Usage rows come from each project's MasterDocumentsUsage. With IncludeNotUsedShortcuts,
 * project shortcuts not already collected from usage are added as rows without master data, and
 * RelationViewItem carries each row.
 */
using CivilDataShortcut;
using DmsApi;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.DSProjectEditor
{
	public class DependencyCollector
	{
		public DependencyCollector(ProjectViewModel model)
		{
			SourceProjectViewModels = new List<ProjectViewModel>() {model};
			// IncludeUsages starts true and IncludeNotUsedShortcuts starts false, so by default
			// only used shortcuts produce rows.
			IncludeUsages = true;
		}
		
		public DependencyCollector(IEnumerable<ProjectViewModel> models)
		{
			SourceProjectViewModels = new List<ProjectViewModel>();
			SourceProjectViewModels.AddRange(models);
			IncludeUsages = true;
		}


		public List<ProjectViewModel> SourceProjectViewModels { get; private set; }

		List<RelationViewItem> _dependencyMapItems;
		public List<RelationViewItem> DependencyMapItems
		{
			get
			{
				if (_dependencyMapItems == null)
				{
					_dependencyMapItems = new List<RelationViewItem>(); 
					foreach (var sourcePvm in SourceProjectViewModels)
					{
						// When the editor hides usage by versions, a project whose ODMA id is a
						// version is skipped entirely.
						if (!sourcePvm.ProjectEditorViewModel.HideUsageByVersions || !sourcePvm.Project.ODMAID.IsVersion())
						{
							// Tracks shortcuts already listed for this project, so the unused pass
							// below skips them.
							List<DataShortcutInfo> collectedDatashortcuts = new List<DataShortcutInfo>();


							if (IncludeUsages)
							{
								foreach (var masterDocumentsUsage in sourcePvm.MasterDocumentsUsage)
								{
									var isAssociatedMaster = sourcePvm.AssociatedDocumentOdmaids.Contains(masterDocumentsUsage.Odmaid);
									foreach (var dsInfo in masterDocumentsUsage.Datashortcuts)
									{
										// With a root document set, a usage is kept when either
										// its master or its source document is that root.
										if (!string.IsNullOrEmpty(RootDocumentOdmaid))
										{
											if (masterDocumentsUsage.Odmaid != RootDocumentOdmaid && dsInfo.ReferenceODMAID != RootDocumentOdmaid)
												continue;
										}
										// A null or empty RootDatashortcuts list means no shortcut
										// filter.
										if (RootDatashortcuts != null && RootDatashortcuts.Any())
										{
											if (!RootDatashortcuts.Contains(dsInfo.DataShortcut))
												continue;
										}

										if (RootProject != null && dsInfo.Project != RootProject)
											continue;

										// Hides usages whose master document or whose shortcut's
										// project is a version.
										if (sourcePvm.ProjectEditorViewModel.HideUsageByVersions && (masterDocumentsUsage.Odmaid.IsVersion() || dsInfo.Project.ODMAID.IsVersion()))
											continue;
										
										// Looks up the project's shortcut by model id to supply
										// the relative path; null when none matches.
										var usageDataShortcut = sourcePvm.Project.Items.FirstOrDefault(d => d.ModelId == dsInfo.ModelId);
										var masterMoniker = sourcePvm.GetMoniker(dsInfo.ReferenceODMAID);
										
										// Source name is the moniker's file name plus the version
										// suffix; an empty or undefined moniker falls back to the
										// shortcut's short DWG file name, or stays empty when no
										// shortcut matched.
										var usageShortName = string.IsNullOrEmpty(masterMoniker) || masterMoniker == Localisation._undefined_ ? "" : masterMoniker.GetFileName() + dsInfo.ReferenceODMAID.GetVersionSuffix();
										if (string.IsNullOrEmpty(usageShortName) && usageDataShortcut != null)
											usageShortName = usageDataShortcut.DWGRelPath.GetShortFileName(false);

										_dependencyMapItems.Add(
											new RelationViewItem {
												DsInfo = dsInfo,
												MasterMoniker = masterDocumentsUsage.Moniker, 
												MasterAssociated = isAssociatedMaster, 
												MasterName = masterDocumentsUsage.Moniker.GetFileName() +  masterDocumentsUsage.Odmaid.GetVersionSuffix(),
												MasterOdmaid = masterDocumentsUsage.Odmaid,

												SourceMoniker = masterMoniker,
												SourceAssociated = sourcePvm.AssociatedDocumentOdmaids.Contains(dsInfo.ReferenceODMAID),
												SourceName = usageShortName,
												SourceOdmaid = dsInfo.ReferenceODMAID,
												SourceRelPath = usageDataShortcut != null ? usageDataShortcut.DWGRelPath : ""
											});

										// A shortcut used by several masters gets one row per
										// usage but only one entry here, compared by Guid.
										if (collectedDatashortcuts.FirstOrDefault(dsd => dsd.Guid == dsInfo.Guid) == null)
											collectedDatashortcuts.Add(dsInfo);
									}
								}
							}
						
							
							if (IncludeNotUsedShortcuts)
							{
								// With a root project set, unused rows come only from that
								// project.
								if(RootProject == null || sourcePvm.Project == RootProject)
								foreach (var dataShortcut in sourcePvm.Project.Items)
								{
									if (!string.IsNullOrEmpty(RootDocumentOdmaid))
									{
										// These rows have no master, so the root document filter
										// checks only the source document.
										if ( dataShortcut.ReferenceODMAID != RootDocumentOdmaid )
											continue;
									}
									if (RootDatashortcuts != null && RootDatashortcuts.Any())
									{
										if (!RootDatashortcuts.Contains(dataShortcut))
											continue;
									}

									// Skips shortcuts already shown as used, so with both flags on
									// each shortcut appears either as usage rows or as one unused
									// row.
									if (collectedDatashortcuts.FirstOrDefault(dsd => dsd.Guid == dataShortcut.Guid) != null)
										continue;
									var masterMoniker = sourcePvm.GetMoniker(dataShortcut.ReferenceODMAID);
									var usageShortName = string.IsNullOrEmpty(masterMoniker) || masterMoniker == Localisation._undefined_ ? "" : masterMoniker.GetFileName() + dataShortcut.ReferenceODMAID.GetVersionSuffix();
									if (string.IsNullOrEmpty(usageShortName))
										usageShortName = dataShortcut.DWGRelPath.GetShortFileName(false);
									
									// Master fields stay null on these rows because no master
									// document uses the shortcut.
									_dependencyMapItems.Add(new RelationViewItem
									{
										DsInfo = new DataShortcutInfo(dataShortcut),
										SourceMoniker = masterMoniker,
										SourceAssociated = !string.IsNullOrEmpty(dataShortcut.ReferenceODMAID) && sourcePvm.AssociatedDocumentOdmaids.Contains(dataShortcut.ReferenceODMAID),
										SourceName = usageShortName,
										SourceOdmaid = dataShortcut.ReferenceODMAID,
										SourceRelPath =  dataShortcut.DWGRelPath
									});
								}
							}
						}
					}							
				}
				return _dependencyMapItems;
			}
		}

		


		public void ResetDependencyMap()
		{
			_dependencyMapItems = null;
		}


		public string RootDocumentOdmaid { get; set; }

		public List<DataShortcut> RootDatashortcuts { get; set; }

		public DataShortcutProject RootProject { get; set; }

		public bool IncludeNotUsedShortcuts { get; set; }
		public bool IncludeUsages { get; set; }
	}

	public class RelationViewItem
	{
		public string MasterMoniker { get; set; }
		public string MasterName { get; set; }
		public string MasterOdmaid { get; set; }
		public bool MasterAssociated { get; set; }

		

		public DataShortcutInfo DsInfo { get; set; }
		public DataShortcutProject DsProject
		{
			get
			{
				return DsInfo.Project;
			}
		}
		public string DsFolderName
		{
			get
			{
				// Empty text when there is no shortcut or it has no folder.
				if (DsInfo.DataShortcut == null || DsInfo.DataShortcut.Folder == null)
					return "";
				return DsInfo.DataShortcut.Folder.FullPath;
			}
		}

		public string  DataShortcutName
		{
			get
			{
				// Returns the missing-shortcut text when no info is set; a placeholder info
				// supplies the same text through its own Name.
				if (DsInfo == null)
					return Localisation.Missing_Data_Shortcut;
				return DsInfo.Name;
			}
		}

		public string SourceMoniker { get; set; }
		public string SourceOdmaid { get; set; }
		public string SourceName { get; set; }
		public string SourceRelPath { get; set; }
		public bool SourceAssociated { get; set; }
	} 
}
