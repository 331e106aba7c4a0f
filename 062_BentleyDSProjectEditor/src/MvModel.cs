using System.Collections.Generic;
using System.Windows;
using CivilDataShortcut;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Класс, описывающий содержимое и поведение модального окна обычного.
    /// </summary>
    public class MvModel
    {
        public string Caption { get; set; }

        public string UpperText { get; set; }
        public List<string> MonikerList { get; set; }
        public List<string> ItemsList { get; set; }
        public List<DataShortcut> DatashortcutList { get; set; }
        public string LowerText { get; set; }

        public bool CheckboxValue { get; set; }
        public string CheckboxCaption { get; set; }

        public MessageBoxImage Image { get; set; }
        public MessageBoxButton Buttons { get; set; }

        public bool IsError => Image == MessageBoxImage.Error;
        public bool IsInfo => Image == MessageBoxImage.Information;
        public bool IsWarning => Image == MessageBoxImage.Warning;
        public bool IsQuestion => Image == MessageBoxImage.Question;

        /// <summary>
        /// OK appears for OK and OKCancel. YesNo shows Yes and No. YesNoCancel shows Yes, No and
        /// Cancel. OKCancel shows OK and Cancel.
        /// </summary>
        public bool HaveOK => Buttons == MessageBoxButton.OK || Buttons == MessageBoxButton.OKCancel;
        public bool HaveNo => Buttons == MessageBoxButton.YesNo || Buttons == MessageBoxButton.YesNoCancel;
        public bool HaveYes => Buttons == MessageBoxButton.YesNo || Buttons == MessageBoxButton.YesNoCancel;
        public bool HaveCancel => Buttons == MessageBoxButton.YesNoCancel || Buttons == MessageBoxButton.OKCancel;

        public bool HaveUpperText => !string.IsNullOrEmpty(UpperText);
        /// <summary>
        /// The lower area is shown if LowerText has content or if any list has items. For example,
        /// a null LowerText with one DataShortcut still gives true.
        /// </summary>
        public bool HaveLowerText => !string.IsNullOrEmpty(LowerText) || HaveMonikerList || HaveItemsList || HaveDatashortcutList;

        /// <summary>
        /// A null list and an empty list both count as absent.
        /// </summary>
        public bool HaveMonikerList => MonikerList != null && MonikerList.Count > 0;
        public bool HaveItemsList => ItemsList != null && ItemsList.Count > 0;
        public bool HaveDatashortcutList => DatashortcutList != null && DatashortcutList.Count > 0;

        /// <summary>
        /// The checkbox is shown only when it has a caption. CheckboxValue alone does not show it.
        /// </summary>
        public bool HaveCheckbox => !string.IsNullOrEmpty(CheckboxCaption);
    }
}
