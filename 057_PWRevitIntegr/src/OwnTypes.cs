// The add-in's own enums that no copy holds (their definitions stood in the native part): the members its dialogs
// and commands name, in the order of the dialogs' lists.
namespace PWRevitIntegr
{
    /// <summary>Which worksets a model or link opens with.</summary>
    public enum WorkSetState { open_All = 0, open_Editable = 1, open_LastViewed = 2, open_Specify = 3 }

    /// <summary>Colors of an attached CAD file (the dialog's list: black and white, preserve, invert).</summary>
    public enum ColorState { COLOR_STATE_BLACKWHITE = 0, COLOR_STATE_PRESERVE = 1, COLOR_STATE_INVERT = 2 }

    /// <summary>Layers of an attached CAD file (the dialog's list: all, visible, specify).</summary>
    public enum LayersState { LAYERS_STATE_ALL = 0, LAYERS_STATE_IGNORE = 1, LAYERS_STATE_SPECIFY = 2 }

    /// <summary>Units of an attached CAD file (the dialog's list: auto-detect, then the eight units).</summary>
    public enum ImportUnitsState { IMPORT_UNITS_STATE_AUTO = 0, IMPORT_UNITS_STATE_FEET = 1, IMPORT_UNITS_STATE_INCHES = 2,
        IMPORT_UNITS_STATE_METERS = 3, IMPORT_UNITS_STATE_DECIMETERS = 4, IMPORT_UNITS_STATE_CENTIMETERS = 5,
        IMPORT_UNITS_STATE_MILLIMETERS = 6, IMPORT_UNITS_STATE_CUSTOM = 7 }

    /// <summary>The format an export command writes.</summary>
    public enum ExportType { DWG, DXF, DGN, SAT, FBX, DWF, GBXML, IFC }
}
