/*
 * Holds the content of a message dialog: a caption, text above and below, an optional list of
 * monikers, an icon choice and a button set. Read-only flags turn the Image and Buttons enum
 * values into yes/no answers and report which text parts are present. The image properties build
 * WPF pack URIs into the assembly running this code, whose name is read once and cached.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;

namespace ProjectPlugin.Utils
{
    public class MvModel
    {
        public string Caption { get; set; }
        public string UpperText { get; set; }
        public List<string> MonikerList { get; set; }
        public string LowerText { get; set; }

        public MessageBoxImage Image { get; set; }

        public MessageBoxButton Buttons { get; set; }

        /// <summary>
        /// Cache for the assembly name, which stays null until ThisAsembly is first read.
        /// </summary>
        private string  _thisAssembly;
        public string ThisAsembly
        {
            get
            {
                if (null == _thisAssembly)
                {
                    // Location is a full file path, so for a path ending in Foo.dll the cached
                    // name is Foo.
                    string thisAssembly = Assembly.GetExecutingAssembly().Location;
                    _thisAssembly = Path.GetFileNameWithoutExtension(thisAssembly);
                }
                return _thisAssembly;
            }
        }

        public bool IsError => Image == MessageBoxImage.Error;

        public bool IsInfo => Image == MessageBoxImage.Information;

        public bool IsWarning => Image == MessageBoxImage.Warning;

        public bool IsQuestion => Image == MessageBoxImage.Question;

        /// <summary>
        /// For example, OKCancel makes HaveOK and HaveCancel true and HaveYes and HaveNo false,
        /// while YesNoCancel makes only HaveOK false.
        /// </summary>
        public bool HaveOK
        {
            get
            {
                return Buttons == MessageBoxButton.OK || Buttons == MessageBoxButton.OKCancel;
            }
        }
        public bool HaveNo
        {
            get
            {
                return Buttons == System.Windows.MessageBoxButton.YesNo || Buttons == System.Windows.MessageBoxButton.YesNoCancel;
            }
        }

        public bool HaveYes
        {
            get
            {
                return Buttons == MessageBoxButton.YesNo || Buttons == MessageBoxButton.YesNoCancel;
            }
        }

        public bool HaveCancel
        {
            get
            {
                return Buttons == MessageBoxButton.YesNoCancel || Buttons == MessageBoxButton.OKCancel;
            }
        }

        public bool HaveUpperText
        {
            get
            {
                return string.IsNullOrEmpty(UpperText) == false;
            }
        }

        public bool HaveLowerText
        {
            get
            {
                // A non-empty moniker list counts as lower text even when LowerText itself is null
                // or empty.
                return string.IsNullOrEmpty(LowerText) == false || HaveMonikerList;
            }
        }

        public bool HaveMonikerList
        {
            get { return MonikerList != null && MonikerList.Count > 0; }
        }

        /// <summary>
        /// Each URI names the cached assembly, so it resolves to a resource under Images inside
        /// that assembly.
        /// </summary>
        public string ProjectImage => $"pack://application:,,,/{ThisAsembly};component/Images/project_16.png";

        public string ErrorImage => $"pack://application:,,,/{ThisAsembly};component/Images/Messagebox/error_32.png";

        public string InfoImage => $"pack://application:,,,/{ThisAsembly};component/Images/Messagebox/info_32.png";

        public string WarningImage => $"pack://application:,,,/{ThisAsembly};component/Images/Messagebox/warning_32.png";

        public string QuestionImage => $"pack://application:,,,/{ThisAsembly};component/Images/Messagebox/question_32.png";

    }
}
