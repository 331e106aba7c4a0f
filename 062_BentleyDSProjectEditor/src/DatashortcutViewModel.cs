/*
 * Presents one data shortcut of a project to the editor UI, or a placeholder holding only a model
 * id and name when no shortcut is given. References, usage grouping, source moniker, association
 * and tooltip are computed lazily from the owning ProjectViewModel and cached in fields.
 * UpdateModel clears those caches, optionally revalidates, reloads children and raises change
 * notifications so bound views read fresh values. Validate stores the Validatior result and
 * derives HasErrors, HasInfos and ValidationStatus from it, and the Name and DsUseToMatch setters
 * write through to the shortcut and mark the project modified.
 */
using DmsApi;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Media.Animation;
using CivilDataShortcut;
using System.Windows;
using System.IO;

namespace Bentley.DSProjectEditor
{
	public class DatashortcutViewModel : PropertyObservable
	{
		/// <summary>
		/// Shared by all instances as the choices for the match mode; DsUseToMatch maps the
		/// shortcut's UseToMatch value to one of these entries.
		/// </summary>
		private static List<UseToMatchViev> _useToMatchValues;
		static DatashortcutViewModel()
		{
			_useToMatchValues = new List<UseToMatchViev>()
			{
				new UseToMatchViev {Name = Localisation.Handle_or_Name, Value = UseToMatch.HandleOrName},
				new UseToMatchViev {Name = Localisation.Name_Only, Value = UseToMatch.NameOnly},
				new UseToMatchViev {Name = Localisation.Handle_Only, Value = UseToMatch.HandleOnly},
			};
		}

		public DatashortcutViewModel(DataShortcut ds, IList<DataShortcut> allDatashortcuts, ProjectViewModel projectViewModel)
		{
			DataShortcut = ds;
			DataShortcuts = allDatashortcuts;
			ProjectViewModel = projectViewModel;
		}
		
		/// <summary>
		/// Placeholder constructor: DataShortcut stays null, and only Name, ModelId and Type have
		/// fallbacks for that case; the other members read DataShortcut directly.
		/// </summary>
		public DatashortcutViewModel(IList<DataShortcut> allDatashortcuts, ProjectViewModel projectViewModel, int modelId, string name = "")
		{
			_name = name;
			_modelId = modelId;
			DataShortcuts = allDatashortcuts;
			ProjectViewModel = projectViewModel;
		}

		public DataShortcut DataShortcut { get; private set; }
		public IList<DataShortcut> DataShortcuts { get; private set; }
		public ProjectViewModel ProjectViewModel { get; internal set; }

		public bool HaveParentAlignment { get { return !string.IsNullOrEmpty(DataShortcut.ParentAlignmentPath); } }
		public string ParentAlignmentLocation { get { return DataShortcut.ParentAlignmentPath; } }
		string _sourceMoniker;
		int _modelId = -1;

		public List<DataShortcut> ChildrenShortcuts { get; set; }

		public string SourceMoniker
		{
			get
			{
				// Cached until UpdateModel clears it; an empty result is recomputed on each read.
				// A model id held by more than one shortcut in the project yields the unresolved
				// text instead of a moniker.
				if (string.IsNullOrEmpty(_sourceMoniker))
				{
					_sourceMoniker = this.ProjectViewModel.Project.IsModelIdDuplicated(this.ModelId) ? Localisation._unresolved_ : ProjectViewModel.GetMoniker(SourceOdmaid);
				}
				return _sourceMoniker;
			}
		}

		public string SourceOdmaid
		{
			get { return DataShortcut.ReferenceODMAID; }
		}

		
		/// <summary>
		/// Null means not yet computed; UpdateModel resets it to null so the next read looks the
		/// source up again.
		/// </summary>
		bool ? _sourceAssociated = null;
		public bool SourceAssociated
		{
			get
			{
				if (_sourceAssociated == null)
				{
					if (string.IsNullOrEmpty(SourceOdmaid))
						_sourceAssociated = false;
					else
						_sourceAssociated = this.ProjectViewModel.AssociatedDocumentOdmaids.Contains(SourceOdmaid);
				}

				return _sourceAssociated.Value;
			}
		}

		public string Filename
		{
			get { return Path.GetFileName(DataShortcut.DWGRelPath); }
		}
		List<ValidationError> _errors;
		public void Validate()
		{

			// Validatior receives this view model and the project's full list of shortcut view
			// models.
			_errors = Validatior.Validate(this, ProjectViewModel.DataShortcutViewModels);
			// Severities above Information count as errors, while HasInfos is true for any entry.
			// Example: one Information entry gives HasErrors false, HasInfos true and
			// ValidationStatus Information; no entries give Regular.
			HasErrors = Errors.Any(e => e.ErrorSeverity > ErrorSeverity.Information);
			HasInfos = HasErrors || Errors.Any();
			ValidationStatus = _errors.Count > 0 ? _errors.Max(e => e.ErrorSeverity) : ErrorSeverity.Regular;
			
			OnPropertyChanged(() => Errors);
			OnPropertyChanged(() => HasErrors);
			OnPropertyChanged(() => HasInfos);
			OnPropertyChanged(() => ValidationStatus);
			// After the first Validate _errors is no longer null, so this flips from true to
			// false.
			OnPropertyChanged(() => ValidationNotPerformed);
		}

		public List<ValidationError> Errors
		{
			get
			{
				return _errors;
			}
		}
		
		public bool HasErrors { get; set; }
		public bool HasInfos { get; set; }

		public ErrorSeverity ValidationStatus { get; set; }

		public bool HasChildren { get; set; }
		public bool ValidationNotPerformed
		{
			get { return _errors == null; }
		}


		public void UpdateModel(bool validateModel = true)
		{
			ParentAlignment = DataShortcut.GetParent();
			
			// Caches are cleared before Validate, so any of them read during validation are
			// rebuilt from current project data.
			_referencesToThisShortcut = null;
			_sourceAssociated = null;
			_usageModels = null;
			if (validateModel)
				Validate();
			// Cleared after Validate, so a moniker cached during validation is dropped and rebuilt
			// on the next read.
			_sourceMoniker = null;
			ChildrenShortcuts = DataShortcut.GetChildrenDatashortcut();
			HasChildren = ChildrenShortcuts.Any();
			// Each notification makes bound views call the getters again, which refill the caches
			// cleared above.
			OnPropertyChanged(() => SourceMoniker);
			OnPropertyChanged(() => SourceOdmaid);
			OnPropertyChanged(() => Filename);
			OnPropertyChanged(() => DsUseToMatch);
			OnPropertyChanged(() => UsageMonkers);
			OnPropertyChanged(() => UsageModels);
			OnPropertyChanged(() => UniqueUsageCount);
			OnPropertyChanged(() => HaveUsage);
			OnPropertyChanged(() => UsageCount);

			OnPropertyChanged(() => Name);
			OnPropertyChanged(() => ReferencesToThisShortcut);
			OnPropertyChanged(() => IsReadOnly);
			OnPropertyChanged(() => ParentAlignment);
			OnPropertyChanged(() => SourceAssociated);

			OnPropertyChanged(() => ChildrenShortcuts);
			OnPropertyChanged(() => HasChildren);
			OnPropertyChanged(() => IsAssociatedTooltip);
		}





		bool _isFound;
		public bool IsFound
		{
			get
			{
				return _isFound;
			}
			set
			{
				_isFound = value;
				OnPropertyChanged(() => IsFound);
			}
		}

		public List<UseToMatchViev> AllowedUseToMatch
		{
			get
			{
				return _useToMatchValues;
			}
		}

		public UseToMatchViev DsUseToMatch
		{
			get
			{
				return _useToMatchValues.FirstOrDefault(v => v.Value == DataShortcut.UseToMatch);
			}
			set
			{
				// Only a real change marks the project modified; the assignment and notification
				// happen either way.
				if (DataShortcut.UseToMatch != value.Value)
				{
					ProjectViewModel.IsModified = true;
				}
				
				DataShortcut.UseToMatch = value.Value;
				OnPropertyChanged(() => DsUseToMatch);
			}
		}

		List<ReferenceInformation> _referencesToThisShortcut;
		public List<ReferenceInformation> ReferencesToThisShortcut
		{
			get
			{
				if (_referencesToThisShortcut == null)
				{

					// Keeps the project's references whose model id matches this shortcut; cached
					// until UpdateModel clears it.
					_referencesToThisShortcut = ProjectViewModel.ReferencesToProject.Where(r => r.ModelId == DataShortcut.ModelId).ToList();
				}
				return _referencesToThisShortcut;
			}
		}

		public int UsageCount
		{
			get
			{
				return ReferencesToThisShortcut.Count;
			}
		}

		/// <summary>
		/// Counts distinct master documents, while UsageCount counts every single reference.
		/// </summary>
		public int UniqueUsageCount
		{
			get
			{
				return UsageModels.Count;
			}
		}

		

		public List<string> UsageMonkers
		{
			get
			{
				
				// One moniker per reference, so a master that references this shortcut twice
				// appears twice.
				return ReferencesToThisShortcut.Select(s=>ProjectViewModel.GetMoniker(s.MasterOdmaid)).ToList();
			}
		}

		public class DataShortcutUsageViewModel
		{
			public string Moniker { get; set; }
			public string OdmaId { get; set; }
			public int UsageCount { get; set; }
		}

		List<DataShortcutUsageViewModel> _usageModels;
		public List<DataShortcutUsageViewModel> UsageModels
		{
			get
			{
				
				// Groups references by master ODMA id. Example: masters A, A, B give two entries,
				// A with count 2 and B with count 1, sorted by moniker.
				if (_usageModels == null)
				{
					var dic = new Dictionary<string, DataShortcutUsageViewModel>();
					foreach (var r in ReferencesToThisShortcut)
					{
						DataShortcutUsageViewModel usageVm;
						if (dic.TryGetValue(r.MasterOdmaid, out usageVm))
						{
							usageVm.UsageCount++;
						}
						else
						{
							dic.Add(r.MasterOdmaid, new DataShortcutUsageViewModel { Moniker = ProjectViewModel.GetMoniker(r.MasterOdmaid), OdmaId = r.MasterOdmaid, UsageCount = 1 });
						}
					}
					_usageModels = dic.Values.OrderBy(um => um.Moniker).ToList();
				}
				return _usageModels;
			}
		}

		public bool HaveUsage
		{
			get
			{
				return ReferencesToThisShortcut.Any();
			}
		}

		string _name;
		public string Name
		{
			get
			{
				
				if (DataShortcut == null)
					return _name;
				return DataShortcut.Name;
			}

			set
			{
				if (DataShortcut.Name != value)
				{
					// Children are collected before the name changes, then each is re-linked to
					// this shortcut with SetParentBy.
					var children = DataShortcut.GetChildrenDatashortcut();
					DataShortcut.Name = value;
					children.ForEach(childDs => childDs.SetParentBy(DataShortcut));
					
					Validate();
					// The same project's other shortcuts are revalidated too, because each
					// validates against the project list that includes this renamed one.
					foreach (var sourceDS in ProjectViewModel.ProjectEditorViewModel.DatashortcutList.Where(d => d.ProjectViewModel == this.ProjectViewModel))
						sourceDS.Validate();
					ProjectViewModel.IsModified = true;
					// The tooltip is rebuilt here with the new name, because its getter only
					// builds it when the cache is null.
					_isAssociatedTooltip = string.Format(SourceAssociated ? Localisation.AssociatedGridTooltip : Localisation.AssociatedGridTooltip_not, Name, ProjectViewModel.Name);
					OnPropertyChanged(() => Name);
					OnPropertyChanged(() => IsAssociatedTooltip);
				}
			}
		}

		public string FullName
		{
			get
			{
				// Prefixes the converter's text for the shortcut type, then ": " and Name.
				return DatashortcutTypeToStringConverter.Convert(DataShortcut.Type) + ": " + Name;
			}
		}

		string _isAssociatedTooltip;
		public string IsAssociatedTooltip
		{
			get
			{
				// UpdateModel raises a change for this value without clearing the cache, so only
				// the Name setter rebuilds it.
				if (_isAssociatedTooltip == null)
				{
					_isAssociatedTooltip = string.Format(SourceAssociated ? Localisation.AssociatedGridTooltip : Localisation.AssociatedGridTooltip_not, Name, ProjectViewModel.Name);
				}
				return _isAssociatedTooltip;
			}
		}

		public int ModelId
		{
			get
			{
				
				if (DataShortcut == null)
					return _modelId;
				return DataShortcut.ModelId;
			}
		}

		public DataShortcutType Type
		{
			get
			{
				if (DataShortcut == null)
					return default(DataShortcutType);
				return DataShortcut.Type;
			}
		}

		public bool IsReadOnly
		{
			get
			{
				// Any reference to the shortcut makes it read-only.
				return HaveUsage;
			}
		}

		public DataShortcut ParentAlignment { get; private set; }

		public ProjectFolder Folder
		{
			get
			{
				
				return DataShortcut.Folder;
			}
		}

		public bool HaveFolder
		{
			get
			{
				return DataShortcut.HaveNamedFolder();
			}
		}
	}
}
