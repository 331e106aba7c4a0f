/*
 * Holds the state of an attach options dialog as bindable properties and raises a property change
 * for each one that actually changes. Most options come as a group: a selected value or check
 * state, a Label text, and Enabled and Visible flags. The list options add a dictionary from int
 * keys to display strings. The object keeps no rules between properties: whoever fills it sets
 * lists, selections and flags independently. A bound view follows each change through the base
 * class's OnPropertyChanged.
 */
using System.Collections.Generic;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectWise.Integrations.Common.UI
{
    /// <summary>
    /// State of the attach options window: the labels, items, choices and states of the host dialog's controls
    /// </summary>
    public class AttachReferenceVm : PropertyObservable
    {
        /// <summary>
        /// Every backing field starts at its type's default until the owner assigns it: null
        /// strings and dictionaries, false flags and zero selections.
        /// </summary>
        private string _allWorksetsLabel;
        private string _cancelLabel;
        /// <summary>
        /// The categories option: Categories maps int values to display text and _category holds an
        /// int, with nothing here checking that the int is one of the keys.
        /// </summary>
        private Dictionary<int, string> _categories;
        private bool _categoriesEnabled;
        private string _categoriesLabel;
        private bool _categoriesVisible;
        private int _category;
        /// <summary>
        /// The colors option has the same shape as categories: an int choice, a dictionary of int
        /// to text, and enabled, label and visible state.
        /// </summary>
        private int _color;
        private Dictionary<int, string> _colors;
        private bool _colorsEnabled;
        private string _colorsLabel;
        private bool _colorsVisible;
        /// <summary>
        /// Check box options such as correcting lines off axis have a bool value with its own
        /// enabled, label and visible flags, but no item list.
        /// </summary>
        private bool _correctLinesOffAxis;
        private bool _correctLinesOffAxisEnabled;
        private string _correctLinesOffAxisLabel;
        private bool _correctLinesOffAxisVisible;
        private bool _currentViewOnly;
        private bool _currentViewOnlyEnabled;
        private string _currentViewOnlyLabel;
        private bool _currentViewOnlyVisible;
        /// <summary>
        /// The custom ratio is free text; nothing here parses or checks it, and it has no label of
        /// its own.
        /// </summary>
        private string _customRatio;
        private bool _customRatioEnabled;
        private bool _customRatioVisible;
        /// <summary>
        /// Texts of the dialog itself: its title, a document caption, and the file name and path
        /// shown for the item to attach.
        /// </summary>
        private string _dlgTitle;
        private string _documentLabel;
        private string _fileName;
        private string _filePath;
        private bool _importFormItLevels;
        private bool _importFormItLevelsEnabled;
        private string _importFormItLevelsLabel;
        private bool _importFormItLevelsVisible;
        /// <summary>
        /// Layers, places, positions and units each follow the same int choice and int-to-text list
        /// pattern as categories.
        /// </summary>
        private int _layer;
        private Dictionary<int, string> _layers;
        private bool _layersEnabled;
        private string _layersLabel;
        private bool _layersVisible;
        private string _oKLabel;
        private bool _orientToView;
        private bool _orientToViewEnabled;
        private string _orientToViewLabel;
        private bool _orientToViewVisible;
        private int _place;
        private Dictionary<int, string> _places;
        private bool _placesEnabled;
        private string _placesLabel;
        private bool _placesVisible;
        private int _position;
        private Dictionary<int, string> _positions;
        private bool _positionsEnabled;
        private string _positionsLabel;
        private bool _positionsVisible;
        /// <summary>
        /// Worksets have a bool choice with its label, a label for the all-worksets option and a
        /// worksets label, but only one visibility flag and no enabled flag.
        /// </summary>
        private bool _specifyWorkset;
        private string _specifyWorksetLabel;
        private int _unit;
        private Dictionary<int, string> _units;
        private bool _unitsEnabled;
        private string _unitsLabel;
        private bool _unitsVisible;
        private string _worksetsLabel;
        private bool _worksetsVisible;

        /// <summary>
        /// Each setter passes its own name as a literal, so a renamed property needs the new string
        /// too, or bound views stop updating for it.
        /// </summary>
        public string AllWorksetsLabel { get { return _allWorksetsLabel; } set { Set(ref _allWorksetsLabel, value, "AllWorksetsLabel"); } }
        public string CancelLabel { get { return _cancelLabel; } set { Set(ref _cancelLabel, value, "CancelLabel"); } }
        /// <summary>
        /// Dictionary properties compare by reference: replacing the dictionary notifies, but
        /// adding items to the one already set does not.
        /// </summary>
        public Dictionary<int, string> Categories { get { return _categories; } set { Set(ref _categories, value, "Categories"); } }
        public bool CategoriesEnabled { get { return _categoriesEnabled; } set { Set(ref _categoriesEnabled, value, "CategoriesEnabled"); } }
        public string CategoriesLabel { get { return _categoriesLabel; } set { Set(ref _categoriesLabel, value, "CategoriesLabel"); } }
        public bool CategoriesVisible { get { return _categoriesVisible; } set { Set(ref _categoriesVisible, value, "CategoriesVisible"); } }
        /// <summary>
        /// Selections are plain ints; setting Category from 3 to 3 raises nothing, while 3 to 4
        /// raises a "Category" change.
        /// </summary>
        public int Category { get { return _category; } set { Set(ref _category, value, "Category"); } }
        public int Color { get { return _color; } set { Set(ref _color, value, "Color"); } }
        public Dictionary<int, string> Colors { get { return _colors; } set { Set(ref _colors, value, "Colors"); } }
        public bool ColorsEnabled { get { return _colorsEnabled; } set { Set(ref _colorsEnabled, value, "ColorsEnabled"); } }
        public string ColorsLabel { get { return _colorsLabel; } set { Set(ref _colorsLabel, value, "ColorsLabel"); } }
        public bool ColorsVisible { get { return _colorsVisible; } set { Set(ref _colorsVisible, value, "ColorsVisible"); } }
        public bool CorrectLinesOffAxis { get { return _correctLinesOffAxis; } set { Set(ref _correctLinesOffAxis, value, "CorrectLinesOffAxis"); } }
        public bool CorrectLinesOffAxisEnabled { get { return _correctLinesOffAxisEnabled; } set { Set(ref _correctLinesOffAxisEnabled, value, "CorrectLinesOffAxisEnabled"); } }
        public string CorrectLinesOffAxisLabel { get { return _correctLinesOffAxisLabel; } set { Set(ref _correctLinesOffAxisLabel, value, "CorrectLinesOffAxisLabel"); } }
        public bool CorrectLinesOffAxisVisible { get { return _correctLinesOffAxisVisible; } set { Set(ref _correctLinesOffAxisVisible, value, "CorrectLinesOffAxisVisible"); } }
        public bool CurrentViewOnly { get { return _currentViewOnly; } set { Set(ref _currentViewOnly, value, "CurrentViewOnly"); } }
        public bool CurrentViewOnlyEnabled { get { return _currentViewOnlyEnabled; } set { Set(ref _currentViewOnlyEnabled, value, "CurrentViewOnlyEnabled"); } }
        public string CurrentViewOnlyLabel { get { return _currentViewOnlyLabel; } set { Set(ref _currentViewOnlyLabel, value, "CurrentViewOnlyLabel"); } }
        public bool CurrentViewOnlyVisible { get { return _currentViewOnlyVisible; } set { Set(ref _currentViewOnlyVisible, value, "CurrentViewOnlyVisible"); } }
        /// <summary>
        /// Strings compare by value, so assigning an equal but distinct string raises no change.
        /// </summary>
        public string CustomRatio { get { return _customRatio; } set { Set(ref _customRatio, value, "CustomRatio"); } }
        public bool CustomRatioEnabled { get { return _customRatioEnabled; } set { Set(ref _customRatioEnabled, value, "CustomRatioEnabled"); } }
        public bool CustomRatioVisible { get { return _customRatioVisible; } set { Set(ref _customRatioVisible, value, "CustomRatioVisible"); } }
        public string DlgTitle { get { return _dlgTitle; } set { Set(ref _dlgTitle, value, "DlgTitle"); } }
        public string DocumentLabel { get { return _documentLabel; } set { Set(ref _documentLabel, value, "DocumentLabel"); } }
        public string FileName { get { return _fileName; } set { Set(ref _fileName, value, "FileName"); } }
        public string FilePath { get { return _filePath; } set { Set(ref _filePath, value, "FilePath"); } }
        /// <summary>
        /// ImportFormItLevels and OrientToView follow the check box pattern of CorrectLinesOffAxis,
        /// each with enabled, label and visible flags.
        /// </summary>
        public bool ImportFormItLevels { get { return _importFormItLevels; } set { Set(ref _importFormItLevels, value, "ImportFormItLevels"); } }
        public bool ImportFormItLevelsEnabled { get { return _importFormItLevelsEnabled; } set { Set(ref _importFormItLevelsEnabled, value, "ImportFormItLevelsEnabled"); } }
        public string ImportFormItLevelsLabel { get { return _importFormItLevelsLabel; } set { Set(ref _importFormItLevelsLabel, value, "ImportFormItLevelsLabel"); } }
        public bool ImportFormItLevelsVisible { get { return _importFormItLevelsVisible; } set { Set(ref _importFormItLevelsVisible, value, "ImportFormItLevelsVisible"); } }
        public int Layer { get { return _layer; } set { Set(ref _layer, value, "Layer"); } }
        public Dictionary<int, string> Layers { get { return _layers; } set { Set(ref _layers, value, "Layers"); } }
        public bool LayersEnabled { get { return _layersEnabled; } set { Set(ref _layersEnabled, value, "LayersEnabled"); } }
        public string LayersLabel { get { return _layersLabel; } set { Set(ref _layersLabel, value, "LayersLabel"); } }
        public bool LayersVisible { get { return _layersVisible; } set { Set(ref _layersVisible, value, "LayersVisible"); } }
        /// <summary>
        /// The OK and Cancel button texts are set from outside like every other label; nothing here
        /// supplies a default.
        /// </summary>
        public string OKLabel { get { return _oKLabel; } set { Set(ref _oKLabel, value, "OKLabel"); } }
        public bool OrientToView { get { return _orientToView; } set { Set(ref _orientToView, value, "OrientToView"); } }
        public bool OrientToViewEnabled { get { return _orientToViewEnabled; } set { Set(ref _orientToViewEnabled, value, "OrientToViewEnabled"); } }
        public string OrientToViewLabel { get { return _orientToViewLabel; } set { Set(ref _orientToViewLabel, value, "OrientToViewLabel"); } }
        public bool OrientToViewVisible { get { return _orientToViewVisible; } set { Set(ref _orientToViewVisible, value, "OrientToViewVisible"); } }
        public int Place { get { return _place; } set { Set(ref _place, value, "Place"); } }
        public Dictionary<int, string> Places { get { return _places; } set { Set(ref _places, value, "Places"); } }
        public bool PlacesEnabled { get { return _placesEnabled; } set { Set(ref _placesEnabled, value, "PlacesEnabled"); } }
        public string PlacesLabel { get { return _placesLabel; } set { Set(ref _placesLabel, value, "PlacesLabel"); } }
        public bool PlacesVisible { get { return _placesVisible; } set { Set(ref _placesVisible, value, "PlacesVisible"); } }
        public int Position { get { return _position; } set { Set(ref _position, value, "Position"); } }
        public Dictionary<int, string> Positions { get { return _positions; } set { Set(ref _positions, value, "Positions"); } }
        public bool PositionsEnabled { get { return _positionsEnabled; } set { Set(ref _positionsEnabled, value, "PositionsEnabled"); } }
        public string PositionsLabel { get { return _positionsLabel; } set { Set(ref _positionsLabel, value, "PositionsLabel"); } }
        public bool PositionsVisible { get { return _positionsVisible; } set { Set(ref _positionsVisible, value, "PositionsVisible"); } }
        public bool SpecifyWorkset { get { return _specifyWorkset; } set { Set(ref _specifyWorkset, value, "SpecifyWorkset"); } }
        public string SpecifyWorksetLabel { get { return _specifyWorksetLabel; } set { Set(ref _specifyWorksetLabel, value, "SpecifyWorksetLabel"); } }
        public int Unit { get { return _unit; } set { Set(ref _unit, value, "Unit"); } }
        public Dictionary<int, string> Units { get { return _units; } set { Set(ref _units, value, "Units"); } }
        public bool UnitsEnabled { get { return _unitsEnabled; } set { Set(ref _unitsEnabled, value, "UnitsEnabled"); } }
        public string UnitsLabel { get { return _unitsLabel; } set { Set(ref _unitsLabel, value, "UnitsLabel"); } }
        public bool UnitsVisible { get { return _unitsVisible; } set { Set(ref _unitsVisible, value, "UnitsVisible"); } }
        public string WorksetsLabel { get { return _worksetsLabel; } set { Set(ref _worksetsLabel, value, "WorksetsLabel"); } }
        public bool WorksetsVisible { get { return _worksetsVisible; } set { Set(ref _worksetsVisible, value, "WorksetsVisible"); } }

        /// <summary>
        /// Compares the old and new value with T's default equality comparer and returns early when
        /// they are equal, so a change is raised only when the stored value moves. The field is
        /// written before OnPropertyChanged, so handlers that read the property see the new value.
        /// </summary>
        void Set<T>(ref T field, T value, string propertyName)
        {
            // When T is a reference type, null to null counts as equal and raises nothing, while
            // null to a value raises once.
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            OnPropertyChanged(propertyName);
        }
    }
}
