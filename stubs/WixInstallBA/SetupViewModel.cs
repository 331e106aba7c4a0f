// Stand-in for the maker's bootstrapper application (WixInstallBA): the feature tree the UI and the extensions work on.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

namespace WixInstallBA
{
    public class SetupViewModel
    {
        public SetupViewModel()
        {
            ApplyCommand = new RelayCommand(param =>
            {
                var model = WixInstallBA.SetupModel;
                model.Engine.Plan(model.PlannedAction);
                model.Engine.Apply(IntPtr.Zero);
            });
        }

        public ObservableCollection<FeatureViewModel> FeatureNodes { get; } = new ObservableCollection<FeatureViewModel>();

        public ObservableCollection<FeatureViewModel> FlatenedFeatureList { get; } = new ObservableCollection<FeatureViewModel>();

        public Dictionary<string, FeatureViewModel> FeatureIdToFeatureViewModelMap { get; } = new Dictionary<string, FeatureViewModel>();

        /// <summary>Plans the planned action and applies it.</summary>
        public RelayCommand ApplyCommand { get; }

        public bool IsLayoutAction => WixInstallBA.SetupModel.PlannedAction == LaunchAction.Layout;

        internal void Build(IEnumerable<FeatureNode> nodes)
        {
            FeatureNodes.Clear();
            FlatenedFeatureList.Clear();
            FeatureIdToFeatureViewModelMap.Clear();
            foreach (var node in nodes)
                FeatureNodes.Add(Create(node));
        }

        FeatureViewModel Create(FeatureNode node)
        {
            var feature = new FeatureViewModel(node);
            FlatenedFeatureList.Add(feature);
            FeatureIdToFeatureViewModelMap[feature.Id] = feature;
            foreach (var subNode in node.SubFeatures)
                feature.SubFeatures.Add(Create(subNode));
            return feature;
        }
    }

    public class PackageProperties
    {
        public string Package { get; set; }
        public string DisplayName { get; set; }
        public string ProductCode { get; set; }
        public string UpgradeCode { get; set; }
    }

    /// <summary>A package's or feature's state, on the machine or as requested.</summary>
    public class FeatureNodeState
    {
        public PackageState PackageState { get; set; }
        public FeatureState FeatureState { get; set; }
        public bool Present => PackageState == PackageState.Present;
    }

    public class FeatureViewModel : SetupNotifyPropertyChanged
    {
        FeatureTreeNodeState m_checked;
        bool m_isVisible;
        bool m_isSelected;
        bool m_isSelectionEnabled = true;
        bool m_isDisabled;

        public FeatureViewModel(FeatureNode node)
        {
            FeatureNodeFromLayout = node;
            Id = node.Id;
            Name = node.Name ?? node.Id;
            Description = node.Description;
            Size = node.Size;
            m_isVisible = node.Visible;
            m_checked = node.Checked ? FeatureTreeNodeState.Checked : FeatureTreeNodeState.Unchecked;
            WixBAPackageProperties = new PackageProperties
            {
                Package = node.Package ?? string.Empty,
                DisplayName = node.Name,
                ProductCode = node.ProductCode,
                UpgradeCode = node.UpgradeCode
            };
            FeatureNodeMachineState = new FeatureNodeState
            {
                PackageState = node.Installed ? PackageState.Present : PackageState.Absent,
                FeatureState = node.Installed ? FeatureState.Local : FeatureState.Absent
            };
            FeatureNodeRequestedState = new FeatureNodeState { PackageState = PackageState.Unknown };
        }

        public string Id { get; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Comments { get; set; }
        public long Size { get; set; }
        public long DownloadSize { get; set; }

        public FeatureNode FeatureNodeFromLayout { get; }
        public PackageProperties WixBAPackageProperties { get; }
        public FeatureNodeState FeatureNodeMachineState { get; }
        public FeatureNodeState FeatureNodeRequestedState { get; }
        public RelatedOperation PackageRelatedOperation { get; set; }

        public ObservableCollection<FeatureViewModel> SubFeatures { get; } = new ObservableCollection<FeatureViewModel>();

        public IEnumerable<FeatureViewModel> VisibleSubFeatures => SubFeatures.Where(f => f.IsVisible);

        /// <summary>The check box state; SelectChildren and DeselectChildren (un)check the feature and all below it.</summary>
        public FeatureTreeNodeState IsCheckedInFeatureTree
        {
            get => m_checked;
            set
            {
                if (value == FeatureTreeNodeState.SelectChildren || value == FeatureTreeNodeState.DeselectChildren)
                {
                    foreach (var subFeature in SubFeatures)
                        subFeature.IsCheckedInFeatureTree = value;
                    value = value == FeatureTreeNodeState.SelectChildren ? FeatureTreeNodeState.Checked : FeatureTreeNodeState.Unchecked;
                }
                m_checked = value;
                OnPropertyChanged("IsCheckedInFeatureTree");
            }
        }

        public bool IsChecked => IsCheckedInFeatureTree == FeatureTreeNodeState.Checked;

        public bool IsRepair { get; set; }
        public bool IsRepairEnabled => FeatureNodeMachineState.Present;

        public bool IsVisible { get => m_isVisible; set { m_isVisible = value; OnPropertyChanged("IsVisible"); } }
        public bool IsSelected { get => m_isSelected; set { m_isSelected = value; OnPropertyChanged("IsSelected"); } }
        public bool IsSelectionEnabled { get => m_isSelectionEnabled && !m_isDisabled; set { m_isSelectionEnabled = value; OnPropertyChanged("IsSelectionEnabled"); } }
        public bool IsDisabled { get => m_isDisabled; set { m_isDisabled = value; OnPropertyChanged("IsDisabled"); } }
    }

    /// <summary>The tree's check box state; True/IsChecked and False/IsUnChecked name Checked and Unchecked.</summary>
    public struct FeatureTreeNodeState : IEquatable<FeatureTreeNodeState>
    {
        readonly int m_code;

        FeatureTreeNodeState(int code) { m_code = code; }

        public static readonly FeatureTreeNodeState Unchecked = new FeatureTreeNodeState(0);
        public static readonly FeatureTreeNodeState Checked = new FeatureTreeNodeState(1);
        public static readonly FeatureTreeNodeState Indeterminate = new FeatureTreeNodeState(2);
        public static readonly FeatureTreeNodeState SelectChildren = new FeatureTreeNodeState(3);
        public static readonly FeatureTreeNodeState DeselectChildren = new FeatureTreeNodeState(4);
        public static readonly FeatureTreeNodeState True = Checked;
        public static readonly FeatureTreeNodeState False = Unchecked;
        public static readonly FeatureTreeNodeState IsChecked = Checked;
        public static readonly FeatureTreeNodeState IsUnChecked = Unchecked;

        public static implicit operator bool?(FeatureTreeNodeState state)
        {
            return state.m_code == 1 ? true : state.m_code == 0 ? (bool?)false : null;
        }

        public static bool operator ==(FeatureTreeNodeState a, FeatureTreeNodeState b) => a.m_code == b.m_code;
        public static bool operator !=(FeatureTreeNodeState a, FeatureTreeNodeState b) => a.m_code != b.m_code;
        public bool Equals(FeatureTreeNodeState other) => m_code == other.m_code;
        public override bool Equals(object obj) => obj is FeatureTreeNodeState other && Equals(other);
        public override int GetHashCode() => m_code;
        public override string ToString() => new[] { "Unchecked", "Checked", "Indeterminate", "SelectChildren", "DeselectChildren" }[m_code];
    }
}
