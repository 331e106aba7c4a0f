/*
 * Holds the options that the attach dialog shows and that the attach hooks read back; the hooks
 * cast its enum choices to int and use them as combo-box indexes in the host dialog. A hook
 * creates it with an object initializer, setting the Show flags and the values read from the host
 * dialog, and only then binds it to the window. Only the AttachPosition and Units setters raise
 * change notifications, so the other properties have to be set before binding.
 */
using System;
using System.Linq;
using System.Windows.Media;
using Autodesk.Revit.UI;
using ZalteRenPresentation;
using ZalteRenPresentation.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachReferenceVm : PropertyObservable
    {
        #region Constructor
        public AttachReferenceVm()
        {
            // Defaults are a custom scale of one and automatic center-to-center placement, so the
            // dialog opens with a valid choice even when the hook sets neither.
            CustomRatio = "1.000000";
            AttachPosition = AttachPosition.Auto_CenterToCenter;
        }
        #endregion

        public bool CustomRatioEnabled => Units == AttachUnits.Custom_factor;

        #region Properties
        public string FileName { get; set; }

        private AttachPosition _attachPosition;
        public AttachPosition AttachPosition
        {
            get => _attachPosition;
            set
            {
                if (_attachPosition == value) return;
                _attachPosition = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AttachPosition));
            }
        }

        /// <summary>
        /// Returns 2 when ShowManualBasePointPositionSetting is set and 1 otherwise.
        /// </summary>
        public int ManualCenterRow => ShowManualBasePointPositionSetting ? 2 : 1;
        public bool ShowPositionSettings { get; set; }
        public bool ShowManualPositionSettings { get; set; }
        public bool ShowManualBasePointPositionSetting { get; set; }
        public bool ShowProjectBaseSettings { get; set; }
        public bool ShowWorkset { get; set; }
        public bool SpecifyWorkset { get; set; }
        public bool ShowPlacementSettings { get; set; }
        public bool ShowAutoCenterBySharedCoords { get; set; }
       
        public AttachColors Colors { get; set; }

        /// <summary>
        /// A new list is built on each read, in the enum's value order, so a list position matches
        /// the int value the hooks later pass as a combo index.
        /// </summary>
        public System.Collections.Generic.List<AttachColors> AllColors => System.Enum.GetValues(typeof(AttachColors)).Cast<AttachColors>().ToList();

        public AttachLayers Layers { get; set; }
        public System.Collections.Generic.List<AttachLayers> AllLayers => System.Enum.GetValues(typeof(AttachLayers)).Cast<AttachLayers>().ToList();

        private AttachUnits _units;
        public AttachUnits Units
        {
            get => _units;
            set
            {
                if (_units == value) return;
                _units = value;
                // Only CustomRatioEnabled is announced, because its value follows Units; no
                // notification is raised under the Units name itself.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CustomRatioEnabled));
            }
        }

        public System.Collections.Generic.List<AttachUnits> AllUnits => System.Enum.GetValues(typeof(AttachUnits)).Cast<AttachUnits>().ToList();

        public string PlaceAt { get; set; }
        public System.Collections.Generic.List<string> AvailablePlaceAt { get; set; }

        public bool CurrentViewOnly { get; set; }
        public bool OrientToView { get; set; }
        public bool CorrectLinesOffAxis { get; set; }
        public string CustomRatio { get; set; }

        private System.Windows.Media.Imaging.BitmapSource _preview;
        public System.Windows.Media.Imaging.BitmapSource Preview
        {
            get
            {
                // Loaded once and cached. If FileName is empty or the file is missing, the field
                // stays null and the check runs again on every read.
                if (null == _preview)
                {
                    if (!string.IsNullOrEmpty(FileName) &&
                        System.IO.File.Exists(FileName))
                    {
                        _preview = ThumbnailExtractor.GetThumbnail(FileName, 256, 256, ThumbnailOptions.AllowEnlargement);
                        // Freezing makes the bitmap immutable, so WPF can use it on threads other
                        // than the one that created it.
                        if(null != _preview) _preview.Freeze();
                    }   
                }
                return _preview;
            }
        }
        #endregion

      
    }
}
