/*
 * View model for the dialog that links or imports a document. It holds the options the user picks
 * (colors, layers, positioning, units, placement, category and view flags) and the Show flags that
 * decide which controls and choices appear. The colors, layers and units lists are rebuilt from
 * their enums on every read. The positioning list is built once, on first read, from the Show
 * flags, so those flags must be set before AllPositioning is first read. Changing Units raises a
 * change notice for CustomRatioEnabled, and the preview thumbnail is loaded from FileName once and
 * cached.
 */
using System.Collections.Generic;
using System.IO;
using System.Windows.Media.Imaging;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Utils;
using System.Linq;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachReferenceVm : PropertyObservable
    {
        /// <summary>
        /// These enable switches are plain public fields that all default to true, and nothing
        /// raises a change notice when they are set.
        /// </summary>
        public bool EnablePositioning = true;
        public bool EnableColors = true;
        public bool EnableLayers = true;
        public bool EnableUnits = true;
        public bool EnablePlaceAt = true;
        public bool EnableOrientToView = true;
        public bool EnableCurrentViewOnly = true;
        public bool EnableCorrectLinesOffAxis = true;

        /// <summary>
        /// Cache for AllPositioning, which stays null until the first read; later changes to the
        /// Show flags do not rebuild it.
        /// </summary>
        private List<AttachPosition> _allPositioning = null;

        /// <summary>
        /// Defaults to link mode, a unit ratio of "1.000000" and center-to-center positioning, so
        /// the positioning choice is valid even when no manual options are shown.
        /// </summary>
        public AttachReferenceVm()
        {
            IsLink = true;
            CustomRatio = "1.000000";
            Positioning = AttachPosition.Auto_CenterToCenter;
        }

        /// <summary>
        /// Computed on each read and refreshed through the notice raised by the Units setter, so a
        /// bound ratio field enables only for the custom factor.
        /// </summary>
        public bool CustomRatioEnabled
        {
            get { return Units == AttachUnits.Custom_factor; }
        }

        /// <summary>
        /// Chooses between the link and import texts in DlgTitle and LabelDocumentTo; as an auto
        /// property it raises no notice, so it should be set before the dialog binds.
        /// </summary>
        public bool IsLink { get; set; }

        public string DlgTitle
        {
            get { return IsLink ? LocalizedStrings.Attachlink : LocalizedStrings.ImportCadCommand_Execute_Import; }
        }

        public string LabelDocumentTo
        {
            get { return IsLink ? LocalizedStrings.Document_to_link : LocalizedStrings.Document_to_import; }
        }

        public string FileName { get; set; }

        /// <summary>
        /// Returns 2 when the base point option is shown and 1 otherwise; it is computed on each
        /// read and never notified.
        /// </summary>
        public int ManualCenterRow
        {
            get { return ShowManualBasePointPositionSetting ? 2 : 1; }
        }

        #region Show/Hide UI elements
        /// <summary>
        /// Position Settings control visibility
        /// </summary>
        public bool ShowPositionSettings { get; set; }

        /// <summary>
        /// AutoCenter By Shared Coordinates control visibility
        /// </summary>
        public bool ShowAutoCenterBySharedCoords { get; set; }

        /// <summary>
        /// Manually Position Settings control visibility - Origin or Center or Base point, horizontal and vertical offset fields
        /// </summary>
        public bool ShowManualPositionSettings { get; set; }

        /// <summary>
        /// Manual Base point Position Setting control visibility
        /// </summary>
        public bool ShowManualBasePointPositionSetting { get; set; }

        /// <summary>
        /// Use the Project Base point to Project Base point alignment
        /// </summary>
        public bool ShowProjectBaseSettings { get; set; }

        /// <summary>
        /// Work  control
        /// </summary>
        public bool ShowWorkset { get; set; }

        /// <summary>
        /// Open Close Worksets control
        /// </summary>
        public bool SpecifyWorkset { get; set; }

        /// <summary>
        /// Placement  control
        /// </summary>
        public bool ShowPlacementSettings { get; set; }

        /// <summary>
        /// Import as category control
        /// </summary>
        public bool ShowImpAsCategory { get; set; }

        #endregion //Show/Hide UI elements

        #region Colors
        public AttachColors Colors { get; set; }
        public List<AttachColors> AllColors
        {
            // Each read returns a new list holding every enum value in declaration order.
            get { return System.Enum.GetValues(typeof(AttachColors)).Cast<AttachColors>().ToList(); }
        }

        #endregion Colors

        #region Layers
        public AttachLayers Layers { get; set; }
        public List<AttachLayers> AllLayers
        {
            get { return System.Enum.GetValues(typeof(AttachLayers)).Cast<AttachLayers>().ToList(); }
        }
        #endregion Layers

        #region Positioning
        public AttachPosition Positioning { get; set; }
        public List<AttachPosition> AllPositioning
        {
            get
            {
                // The build order is fixed: with only ShowManualPositionSettings set, the list is
                // CenterToCenter, OriginToOrigin, Manual_Origin, Manual_Center, and
                // Manual_BasePoint is inserted between the last two only when its flag is also
                // set.
                if (null == _allPositioning)
                {
                    _allPositioning = new List<AttachPosition>();
                    _allPositioning.Add(AttachPosition.Auto_CenterToCenter);
                    _allPositioning.Add(AttachPosition.Auto_OriginToOrigin);
                    if (ShowAutoCenterBySharedCoords) _allPositioning.Add(AttachPosition.Auto_SharedCoord);
                    if (ShowProjectBaseSettings) _allPositioning.Add(AttachPosition.Auto_ProjectBaseToProjectBase);
                    if (ShowManualPositionSettings)
                    {
                        _allPositioning.Add(AttachPosition.Manual_Origin);
                        if (ShowManualBasePointPositionSetting) _allPositioning.Add(AttachPosition.Manual_BasePoint);
                        _allPositioning.Add(AttachPosition.Manual_Center);
                    }
                }

                return _allPositioning;
            }
        }
        #endregion Positioning

        #region Units
        private AttachUnits _units;
        public AttachUnits Units
        {
            get { return _units; }
            set
            {
                // Setting the same value again returns early, so no redundant notice is raised.
                // Only CustomRatioEnabled is announced, not Units itself.
                if (_units == value) return;
                _units = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CustomRatioEnabled));
            }
        }
        public List<AttachUnits> AllUnits
        {
            get { return System.Enum.GetValues(typeof(AttachUnits)).Cast<AttachUnits>().ToList(); }
        }
        #endregion Units

        #region Place At
        public string PlaceAt { get; set; }
        public List<string> AvailablePlaceAt { get; set; }
        #endregion Place At

        #region Import As Category
        public string ImpAsCat { get; set; }
        public List<string> ImportCategories { get; set; }
        #endregion Import As Category

        #region Current View Only
        public bool CurrentViewOnly { get; set; }
        #endregion Current View Only

        #region Orient To View
        public bool OrientToView { get; set; }
        #endregion Orient To View

        #region Correct Lines Off Axis
        public bool CorrectLinesOffAxis { get; set; }
        #endregion Correct Lines Off Axis

        #region Custom Ratio
        /// <summary>
        /// Kept as text; the window filters typing into digits and dots but does not parse the
        /// value.
        /// </summary>
        public string CustomRatio { get; set; }
        #endregion Custom Ratio

        #region Preview
        private BitmapSource _preview;

        public BitmapSource Preview
        {
            get
            {
                // A missing or unnamed file leaves the cache null, so the load is retried on the
                // next read.
                if (null == _preview)
                {
                    if (!string.IsNullOrEmpty(FileName) && File.Exists(FileName))
                    {
                        // Asks for a 256 by 256 thumbnail only; the result can be null, which is
                        // handled below.
                        _preview = ThumbnailExtractor.GetThumbnail(FileName, 256, 256,
                            ThumbnailOptions.ThumbnailOnly);
                        // Freezing makes the bitmap read-only, which lets WPF use it from threads
                        // other than the one that created it.
                        if (null != _preview) _preview.Freeze();
                    }   
                }    
                return _preview;
            }
        }
        #endregion Preview
    }
}
