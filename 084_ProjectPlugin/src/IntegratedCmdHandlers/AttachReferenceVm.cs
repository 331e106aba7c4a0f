/*
 * Holds the options for attaching a reference file and is shared by the hooks, which read and
 * write native dialog controls, and by the WPF AttachReferenceWindow, which binds to it. The Show
 * flags decide which choices appear, above all which positions AllPositioning offers, and must be
 * set before that list is first read. The Enable fields record which native controls were usable.
 * Only the Units setter raises a change notification, and it does so for the derived
 * CustomRatioEnabled.
 */
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Utils;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Media.Imaging;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachReferenceVm : PropertyObservable
    {
        private AttachUnits _units;
        private BitmapSource _preview;

        /// <summary>
        /// These default to true; the CAD hook overwrites them from the enabled and visible states
        /// of the native controls.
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
        /// A new instance is a link, with a factor text of 1.000000 and center-to-center
        /// positioning; Units starts at the enum's zero value because _units is never set here.
        /// </summary>
        public AttachReferenceVm()
        {
            IsLink = true;
            CustomRatio = "1.000000";
            Positioning = AttachPosition.Auto_CenterToCenter;

        }

        public bool CustomRatioEnabled
        { get { return Units == AttachUnits.Custom_factor; } }

        public bool IsLink { get; set; }

        public string DlgTitle
        {
            get
            {
                return IsLink ? LocalizedStrings.Attachlink : LocalizedStrings.ImportCadCommand_Execute_Import;
            }
        }

        public string LabelDocumentTo
        {
            get
            {
                return IsLink ? LocalizedStrings.Document_to_link : LocalizedStrings.Document_to_import;
            }
        }

        public string FileName { get; set; }
        public int ManualCenterRow
        { get { return ShowManualBasePointPositionSetting ? 2 : 1; } }

        public bool ShowPositionSettings { get; set; }

        public bool ShowAutoCenterBySharedCoords { get; set; }

        public bool ShowManualPositionSettings { get; set; }

        public bool ShowManualBasePointPositionSetting { get; set; }

        public bool ShowProjectBaseSettings { get; set; }

        public bool ShowWorkset { get; set; }

        public bool SpecifyWorkset { get; set; }

        public bool ShowPlacementSettings { get; set; }

        public bool ShowImpAsCategory { get; set; }

        public AttachColors Colors { get; set; }

        /// <summary>
        /// Each read builds a new list of the enum's values in value order.
        /// </summary>
        public List<AttachColors> AllColors { get { return typeof(AttachColors).GetEnumValues().Cast<AttachColors>().ToList(); } }

        public AttachLayers Layers { get; set; }

        public List<AttachLayers> AllLayers { get { return typeof(AttachLayers).GetEnumValues().Cast<AttachLayers>().ToList(); } }

        public AttachPosition Positioning { get; set; }

        private List<AttachPosition> _allPositioning = null;

        /// <summary>
        /// Built on first read and then cached, so Show flags changed later have no effect. The
        /// order matters because hooks select native combo items by index into this list. With no
        /// optional flags set, the list holds only CenterToCenter and OriginToOrigin.
        /// </summary>
        public List<AttachPosition> AllPositioning
        {
            get
            {
                if (null == _allPositioning)
                {
                    _allPositioning = new List<AttachPosition>();
                    _allPositioning.Add(AttachPosition.Auto_CenterToCenter);
                    _allPositioning.Add(AttachPosition.Auto_OriginToOrigin);
                    if (ShowAutoCenterBySharedCoords)
                        _allPositioning.Add(AttachPosition.Auto_SharedCoord);
                    if (ShowProjectBaseSettings)
                        _allPositioning.Add(AttachPosition.Auto_ProjectBaseToProjectBase);
                    if (ShowManualPositionSettings)
                    {
                        _allPositioning.Add(AttachPosition.Manual_Origin);
                        if (ShowManualBasePointPositionSetting)
                            _allPositioning.Add(AttachPosition.Manual_BasePoint);
                        _allPositioning.Add(AttachPosition.Manual_Center);
                    }
                }
                return _allPositioning;
            }
        }

        public AttachUnits Units
        {
            get { return _units; }
            set
            {
                // Assigning the current value does nothing; a real change notifies
                // CustomRatioEnabled, which is derived from Units.
                if (_units == value)
                    return;
                _units = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CustomRatioEnabled));
            }
        }

        public List<AttachUnits> AllUnits { get { return typeof(AttachUnits).GetEnumValues().Cast<AttachUnits>().ToList(); } }

        public string PlaceAt { get; set; }

        public List<string> AvailablePlaceAt { get; set; }

        public string ImpAsCat { get; set; }

        public List<string> ImportCategories { get; set; }

        public bool CurrentViewOnly { get; set; }

        public bool OrientToView { get; set; }

        public bool CorrectLinesOffAxis { get; set; }

        public string CustomRatio { get; set; }

        /// <summary>
        /// Loaded lazily as a 256 by 256 thumbnail. While the file name is empty, the file is
        /// missing or no thumbnail comes back, _preview stays null and each read tries again.
        /// Freezing makes the bitmap read-only so WPF can share it.
        /// </summary>
        public BitmapSource Preview
        {
            get
            {
                if (null == _preview)
                {
                    if (!string.IsNullOrEmpty(FileName) && File.Exists(FileName))
                    {
                        _preview = ThumbnailExtractor.GetThumbnail(FileName, 256, 256, ThumbnailOptions.ThumbnailOnly);
                        if (!(null == _preview))
                            _preview.Freeze();
                    }
                }
                return _preview;
            }
        }
    }
}
