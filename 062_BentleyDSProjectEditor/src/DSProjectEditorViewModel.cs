/*
 * Builds a "filter by" context menu from one data shortcut's current values and routes the chosen
 * entry to the matching filter property. Each menu item's command parameter is a dictionary whose
 * "propName" and "propVal" entries must match the names FilterByCmdExecute checks.
 * SuggestOpenNotOpenedProjects finds project ids a document uses that no opened project has,
 * optionally asks the user, then opens each one. The converters turn shortcut and alignment types
 * into localized text or image paths, and validation errors into a severity icon path.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using CivilDataShortcut;
using DmsApi;

namespace Bentley.DSProjectEditor
{
	public partial class ProjectEditorViewModel : PropertyObservable, IDisposable
	{
		private bool IsInSelectedProject(DatashortcutViewModel ds)
		{
			// Requires SelectedNode and its ProjectModel to be set; the shortcut counts as in the
			// project when its Project equals the selected node's Project.
			return ds.DataShortcut.Project == SelectedNode.ProjectModel.Project;
		}

		public void UpdateFilterByMenuItems(DatashortcutViewModel dsvm)
		{
			// Removes entries one by one from a snapshot, so the loop does not enumerate the
			// collection it is changing.
			foreach (var item in _filterByMenuItems.ToList())
			{
				_filterByMenuItems.Remove(item);
			}

			var filterByNameMI = new MenuItem { Header = Localisation.Name };
			// CanExecute always returns true, so every filter entry stays enabled.
			filterByNameMI.Command = new RelayCommand(o => true, FilterByCmdExecute);
			// The "propName" text must equal one of the names FilterByCmdExecute compares against,
			// or choosing the item changes nothing.
			filterByNameMI.CommandParameter = new Dictionary<string, object>
			{
				{ "propName", "Name" },
				{ "propVal", dsvm.Name }
			};
			_filterByMenuItems.Add(filterByNameMI);

			var filterByTypeMI = new MenuItem { Header = Localisation.Type };
			filterByTypeMI.Command = new RelayCommand(o => true, FilterByCmdExecute);
			filterByTypeMI.CommandParameter = new Dictionary<string, object>
			{
				{ "propName", "Type" },
				{ "propVal", DatashortcutTypeToStringConverter.Convert(dsvm.Type) }
			};
			_filterByMenuItems.Add(filterByTypeMI);

			var filterByAssociatedMI = new MenuItem { Header = Localisation.IsAssociated };
			filterByAssociatedMI.Command = new RelayCommand(o => true, FilterByCmdExecute);
			filterByAssociatedMI.CommandParameter = new Dictionary<string, object>
			{
				{ "propName", "IsAssociated" },
				{ "propVal", dsvm.SourceAssociated.ToString() }
			};
			_filterByMenuItems.Add(filterByAssociatedMI);

			var filterBySrcMI = new MenuItem { Header = Localisation.SrcDocLocation };
			filterBySrcMI.Command = new RelayCommand(o => true, FilterByCmdExecute);
			filterBySrcMI.CommandParameter = new Dictionary<string, object>
			{
				{ "propName", "SourceMoniker" },
				{ "propVal", dsvm.SourceMoniker }
			};
			_filterByMenuItems.Add(filterBySrcMI);

			var filterBySrcFilenameMI = new MenuItem { Header = Localisation.SrcDocName };
			filterBySrcFilenameMI.Command = new RelayCommand(o => true, FilterByCmdExecute);
			filterBySrcFilenameMI.CommandParameter = new Dictionary<string, object>
			{
				{ "propName", "FileName" },
				{ "propVal", dsvm.Filename}
			};
			_filterByMenuItems.Add(filterBySrcFilenameMI);

			// This entry has no command of its own; it is a submenu whose children each filter by
			// one usage.
			var filterByUsageMI = new MenuItem();
			var vmUsages = new List<MenuItem>();
			foreach (var usage in dsvm.UsageModels)
			{
				var vmUsage = new MenuItem();
				// The converted value is used both as the header and as the filter value, so the
				// user filters by exactly the text shown.
				var val = new PathToFileNameConverter().Convert(usage.Moniker, null, null, null);
				vmUsage.Header = val;
				vmUsage.Command = new RelayCommand(o => true, FilterByCmdExecute);
				vmUsage.CommandParameter = new Dictionary<string, object>
				{
					{ "propName", "Usage" },
					{ "propVal",  val}
				};
				vmUsages.Add(vmUsage);
			}

			// With no usages, a single "Unused" entry is added whose filter value is "0".
			if (vmUsages.Count() == 0)
			{
				var vmUsage = new MenuItem();
				vmUsage.Header = Localisation.Unused;
				vmUsage.Command = new RelayCommand(o => true, FilterByCmdExecute);
				vmUsage.CommandParameter = new Dictionary<string, object>
				{
					{ "propName", "Usage" },
					{ "propVal",  "0"}
				};
				vmUsages.Add(vmUsage);
			}
			filterByUsageMI.Header = Localisation.Usage;
			filterByUsageMI.ItemsSource = vmUsages;
			_filterByMenuItems.Add(filterByUsageMI);

			var filterByUseToMatchMI = new MenuItem { Header = Localisation.UseToMatch };
			filterByUseToMatchMI.Command = new RelayCommand(o => true, FilterByCmdExecute);
			filterByUseToMatchMI.CommandParameter = new Dictionary<string, object>
			{
				{ "propName", "DsUseToMatch" },
				{ "propVal", dsvm.DsUseToMatch.Name }
			};
			_filterByMenuItems.Add(filterByUseToMatchMI);
		}

		public void FilterByCmdExecute(object prm)
		{
			// Any parameter that is not such a dictionary is ignored and no filter changes.
			if (!(prm is Dictionary<string, object> arguments))
			{
				return;
			}

			// The indexer throws if a key is missing; every item built in UpdateFilterByMenuItems
			// supplies both keys. With "as string", a value that is not a string arrives as null.
			var propName = arguments["propName"] as string;
			var propVal = arguments["propVal"] as string;
			// Each check is independent and the names differ, so at most one filter is set; an
			// unknown name leaves every filter unchanged.
			if (propName == "Name")
			{
				FilterName = propVal;
			}

			if (propName == "Type")
			{
				FilterType = propVal;
			}

			if (propName == "IsAssociated")
			{
				FilterAssociatedText = propVal;
			}

			if (propName == "SourceMoniker")
			{
				FilterSrc = propVal;
			}

			if (propName == "FileName")
			{
				FilterSrcName = propVal;
			}

			if (propName == "Usage")
			{
				FilterUsage = propVal;
			}

			if (propName == "DsUseToMatch")
			{
				FilterUseToMatch = propVal;
			}
		}

		public void SuggestOpenNotOpenedProjects(List<string> usedProjects, bool siletlyOpen = false)
		{
			// Collects the document id of every opened project, for comparing against the ids the
			// document uses.
			var projectsOdmaids = OpenedProjects.Select(pr => pr.ProjectModel.Document.OdmaId).ToList();
			// Keeps the used ids that are not open yet, in the order given by usedProjects.
			var ids = usedProjects.Where(p => !projectsOdmaids.Contains(p)).ToList();
			if (!ids.Any())
			{
				return;
			}
			// A silent call skips the prompt and opens the missing projects at once.
			if (!siletlyOpen)
			{
				var mvm = new MvModel
				{
					UpperText = Localisation.Selected_document_uses_not_opened_projects,
					MonikerList = ids.Select(id => Dms.Provider.DocumentInfo.GetMoniker(id)).ToList(),
					LowerText = Localisation.Do_you_want_to_open_other_projects_related_to_selected_document_,
					Caption = Localisation.Related_Projects,
					Buttons = MessageBoxButton.YesNo,
					Image = MessageBoxImage.Question,
				};

				// Any answer other than Yes cancels, and no project is opened.
				if (MessageWindow.Show(mvm) != MessageBoxResult.Yes)
				{
					return;
				}
			}
			foreach (var id in ids)
			{
				// Each missing id is opened detached and handed to OpenProject with true as its
				// second argument.
				var doc = Dms.Provider.Storage.OpenDetached(id, (OpenDocumentMode)105);
				OpenProject(doc, true);
			}
		}

		/// <summary>
		/// The validation button is shown only while the ValidateOnOpen setting is off.
		/// </summary>
		public bool ShowValidationButton => !Properties.Settings.Default.ValidateOnOpen;
	}

	public class DatashortcutTypeToStringConverter : IValueConverter
	{
		/// <summary>
		/// A shared instance backs the static Convert helpers below.
		/// </summary>
		static DatashortcutTypeToStringConverter instance = new DatashortcutTypeToStringConverter();
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Undefined and any other unlisted shortcut type fall through to the empty string at
			// the end.
			if (value is DataShortcutType)
			{
				switch ((DataShortcutType)value)
				{
					case DataShortcutType.Alignments:
						return Localisation.Alignments;
					case DataShortcutType.Surfaces:
						return Localisation.Surfaces;
					case DataShortcutType.PipeNetworks:
						return Localisation.Pipe_Networks;
					case DataShortcutType.PressurePipeNetworks:
						return Localisation.Pressure_Networks;
					case DataShortcutType.ViewframeGroups:
						return Localisation.View_Frame_Groups;
					case DataShortcutType.Profiles:
						return Localisation.Profiles;
					case DataShortcutType.Corridors:
						return Localisation.Corridors;
					case DataShortcutType.SampleLineGroups:
						return Localisation.SampleLineGroups;
				}
			}
			if (value is AlignmentType)
			{
				switch ((AlignmentType)value)
				{
					case AlignmentType.Centerline:
						return Localisation.DatashortcutTypeToStringConverter_Convert_Centerline_Alignments;
					case AlignmentType.CurbReturn:
						return Localisation.DatashortcutTypeToStringConverter_Convert_Curb_Return_Alignments;
					case AlignmentType.Misc:
						return Localisation.DatashortcutTypeToStringConverter_Convert_Miscellaneous_Alignments;
					case AlignmentType.Offset:
						return Localisation.DatashortcutTypeToStringConverter_Convert_Offset_Alignments;
					case AlignmentType.Rail:
						return Localisation.DatashortcutTypeToStringConverter_Convert_Rail_Alignments;
				}
			}

			// Null, unlisted enum values and any other kind of value all produce "".
			return "";
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// The typed wrappers let code call the converter without binding arguments; the result is
		/// cast to string.
		/// </summary>
		public static string Convert(DataShortcutType type) => instance.Convert(type, null, null, null) as string;
		public static string Convert(AlignmentType type) => instance.Convert(type, null, null, null) as string;
	}

	public class DatashortcutTypeToImageConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Undefined has its own icon, unlike the text converter, which gives no text for it.
			if (value is DataShortcutType)
			{
				switch ((DataShortcutType)value)
				{
					case DataShortcutType.Undefined:
						return "Images\\types\\undefined.png";
					case DataShortcutType.Alignments:
						return "Images\\types\\alignment.png";
					case DataShortcutType.Surfaces:
						return "Images\\types\\surface.png";
					case DataShortcutType.PipeNetworks:
						return "Images\\types\\pipeNetwork.png";
					case DataShortcutType.PressurePipeNetworks:
						return "Images\\types\\pressureNetwork.png";
					case DataShortcutType.ViewframeGroups:
						return "Images\\types\\viewframe.png";
					case DataShortcutType.Profiles:
						return "Images\\types\\profile.png";
					case DataShortcutType.Corridors:
						return "Images\\types\\corridor.png";
					case DataShortcutType.SampleLineGroups:
						return "Images\\types\\samplelinegroup.png";
				}
			}

			// Any unlisted type, or a value that is not a DataShortcutType, shows the project
			// icon.
			return "Images\\project.png";
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}
	}

	public class ErrorToSeverityImageConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Null shows a question icon, whereas an empty collection gives no image at all.
			if (value == null)
			{
				return "Images\\question.png";
			}
			ErrorSeverity severity;
			if (value is ValidationError)
			{
				severity = (value as ValidationError).ErrorSeverity;
			}
			else
			{
				// A value that is neither a ValidationError nor a non-empty collection yields no
				// image.
				if (!(value is System.Collections.ICollection) || (value as System.Collections.ICollection).Count == 0)
				{
					return null;
				}

				// Every element must be a ValidationError or Cast throws. Max compares the enum's
				// underlying values, so the icon follows the member with the greatest value in the
				// collection.
				severity = ((value as System.Collections.ICollection)?.Cast<ValidationError>())
					.Max(e => e.ErrorSeverity);
			}
			switch (severity)
			{
				case ErrorSeverity.Error:
					return "Images\\error.png";
				case ErrorSeverity.Warning:
					return "Images\\Warning.png";
				case ErrorSeverity.Info:
					return "Images\\info.png";
				// Any severity other than these three also shows the info icon.
				default:
					return "Images\\info.png";
			}
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}
	}
}
