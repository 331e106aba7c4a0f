/*
 * Describes a graph node that stands for a project, a master or source drawing, or a data
 * shortcut, and derives its appearance from role flags, IsBroken and selection: background,
 * foreground and border brushes, corner radius and image path. The role flags are tested in a
 * fixed order (master, source, data shortcut, project), and the first flag that is true decides
 * the result. The data-shortcut branches read RelationViewItem.DsInfo.Type, so RelationViewItem
 * must be set before those getters run on a shortcut vertex. Setting IsSelected raises
 * PropertyChanged for BorderThickness and BorderBrush so that bound templates repaint.
 */
using System.ComponentModel;
using System.Windows.Media;
using GraphX.Common.Models;

namespace Bentley.DSProjectEditor.GraphModel
{
    public class DataVertex : VertexBase, INotifyPropertyChanged
    {
        bool _isSelected = false;

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// The local copy of the event guards against a handler being removed between the null
        /// check and the invocation.
        /// </summary>
        internal virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        public string Text { get; set; }
        public string ToolTipHeader { get; set; }
        public string ToolTipText { get; set; }

        /// <summary>
        /// Returns Text unchanged, which is null when no Text was assigned.
        /// </summary>
        public override string ToString()
        {
            return Text;
        }


        public RelationViewItem RelationViewItem { get; set; }

        public bool IsMasterDocument { get; set; }
        public bool IsSourceDocument { get; set; }

        public bool IsProject { get; set; }

        public bool IsDataShortcut { get; set; }
        public bool IsBroken { get; set; }

        #region Brushes, colors, images


        /// <summary>
        /// Examples: a source document with IsBroken set gets White instead of the source gradient.
        /// A shortcut whose type matches no case falls through to Yellow. A vertex with no role
        /// flag gets WhiteSmoke.
        /// </summary>
        public Brush BackGroundBrush
        {
            get
            {
                if (IsMasterDocument)
                    return GradientBrushes.MasterBrush;
                else if (IsSourceDocument)
                    return IsBroken? Brushes.White : GradientBrushes.SourceBrush;
                else if (IsDataShortcut)
                {
                    // A null RelationViewItem or DsInfo here throws NullReferenceException,
                    // because the only guard is IsDataShortcut.
                    switch (this.RelationViewItem.DsInfo.Type)
                    {
                        case CivilDataShortcut.DataShortcutType.Feature: return Brushes.White;
                        case CivilDataShortcut.DataShortcutType.Surfaces: return Brushes.PaleTurquoise;
                        case CivilDataShortcut.DataShortcutType.Corridors: return Brushes.LightSteelBlue;

                        case CivilDataShortcut.DataShortcutType.PressurePipeNetworks: return GradientBrushes.PressureNetworkBrush;
                        case CivilDataShortcut.DataShortcutType.Profiles: return GradientBrushes.ProfileBrush;
                        case CivilDataShortcut.DataShortcutType.Mass: return Brushes.LightYellow;
                        case CivilDataShortcut.DataShortcutType.MaterialList: return Brushes.WhiteSmoke;
                        case CivilDataShortcut.DataShortcutType.SuperElevation: return Brushes.Silver;
                        case CivilDataShortcut.DataShortcutType.SubAssembly: return Brushes.Brown;
                    }
                    return Brushes.Yellow;
                }
                else if (IsProject)
                    return GradientBrushes.ProjectBrush;
                return Brushes.WhiteSmoke;
            }
        }

        /// <summary>
        /// Depends only on IsBroken, not on the role or the selection: Red when broken, Blue
        /// otherwise.
        /// </summary>
        public Brush ForeGroundBrush
        {
            get
            {
                return IsBroken ? Brushes.Red : Brushes.Blue;
            }
        }


        /// <summary>
        /// A project gives 10, a data shortcut gives 6, and everything else gives 0. A vertex
        /// flagged both master and project still gives 0, because master is tested first.
        /// </summary>
        public double CornerRadius
        {
            get
            {
                if (IsMasterDocument)
                    return 0;
                else if (IsSourceDocument)
                    return 0; 
                else if (IsDataShortcut)
                    return 6;
                else if (IsProject)
                    return 10;
                return 0;
            }
        }

        /// <summary>
        /// Evaluates to 1 in both selection states.
        /// </summary>
        public double BorderThickness { get { return _isSelected ? 1 : 1; } }
        public Brush BorderNonSelectedBrush
        {
            get
            {
                return Brushes.Black;
            }
        }

        /// <summary>
        /// A broken source drawing keeps a red border and only shifts to OrangeRed when selected.
        /// An intact source uses Gray when selected and black when not. Feature shortcuts are red
        /// even when unselected. An unmatched shortcut type gives Yellow, and no role flag gives
        /// WhiteSmoke.
        /// </summary>
        public Brush BorderBrush
        {
            get
            {
                if (IsMasterDocument)
                    return _isSelected ? Brushes.Lime : BorderNonSelectedBrush;
                else if (IsSourceDocument)
                    return IsBroken?
                            _isSelected? Brushes.OrangeRed: Brushes.Red: 
                            _isSelected? Brushes.Gray: BorderNonSelectedBrush;

                else if (IsDataShortcut)
                {
                    // This switch needs a non-null RelationViewItem and DsInfo, just like the
                    // background switch.
                    switch ( this.RelationViewItem.DsInfo.Type)
                    {
                        case CivilDataShortcut.DataShortcutType.Feature: return _isSelected ? Brushes.OrangeRed: Brushes.Red;
                        case CivilDataShortcut.DataShortcutType.Surfaces: return _isSelected ? Brushes.DarkTurquoise: BorderNonSelectedBrush;
                        case CivilDataShortcut.DataShortcutType.Corridors: return _isSelected ? Brushes.Gray : BorderNonSelectedBrush; 

                        case CivilDataShortcut.DataShortcutType.PressurePipeNetworks: return _isSelected ? Brushes.MediumOrchid: BorderNonSelectedBrush; 
                        case CivilDataShortcut.DataShortcutType.Profiles: return _isSelected ? Brushes.Green: BorderNonSelectedBrush; 
                        case CivilDataShortcut.DataShortcutType.Mass: return _isSelected ? Brushes.Gold: BorderNonSelectedBrush;  
                        case CivilDataShortcut.DataShortcutType.MaterialList: return _isSelected ? Brushes.Gray: BorderNonSelectedBrush; 
                        case CivilDataShortcut.DataShortcutType.SuperElevation: return _isSelected ? Brushes.Silver: BorderNonSelectedBrush; 
                        case CivilDataShortcut.DataShortcutType.SubAssembly: return _isSelected ? Brushes.Brown : BorderNonSelectedBrush; 

                    }
                    return Brushes.Yellow;
                }
                else if (IsProject)
                    return _isSelected ? Brushes.SkyBlue : BorderNonSelectedBrush;
                return Brushes.WhiteSmoke;
            }
        }

        public bool IsSelected 
        { 
            get 
            {
                return _isSelected; 
            }
            set 
            {
                // Assigning any value, including the current one, raises both notifications.
                _isSelected = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<double>(() => this.BorderThickness));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<Brush>(() => this.BorderBrush));
            }
        }

        /// <summary>
        /// A single converter instance is shared by every vertex, since it is static.
        /// </summary>
        private static DatashortcutTypeToImageConverter imgConv = new DatashortcutTypeToImageConverter();
        public string Image
        {
            get
            {
                if (IsMasterDocument)
                    return @"Images\dwg.png";
                else if (IsSourceDocument)
                    return IsBroken ? @"Images\dwg_broken.png" : @"Images\dwg.png";
                else if (IsDataShortcut)
                {
                    // Passes the shortcut type with target type string and a null parameter and
                    // culture. Because the result is cast with as, a non-string result yields
                    // null.
                    return imgConv.Convert(this.RelationViewItem.DsInfo.Type, typeof(string), null, null) as string;
                }
                else if (IsProject)
                    return @"Images\project.png";
                // Used when no role flag is set.
                return @"Images\error.png";
            }
        }

#endregion
    }


}
