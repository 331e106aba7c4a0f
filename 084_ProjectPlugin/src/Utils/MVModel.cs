/*
 * Holds the content of a custom message box and turns it into read-only flags and image paths that
 * a view can bind to. The content covers the caption, the texts, an optional moniker list and
 * check box, the button labels, the icon kind, the button set and the owner window. Callers fill
 * the settable properties before the box is shown. The flags are recomputed from Image, Buttons
 * and the texts on every read, so they never go stale.
 */
using System.Windows;
using System.Collections.Generic;
using System.Reflection;
using System.IO;

namespace ProjectPlugin.Utils
{
  public class MvModel
  {
    /// <summary>
    /// Button labels start from localized defaults and can be overridden for each message before it
    /// is shown.
    /// </summary>
    private string _BtnOkText = LocalizedStrings.Ok_Content;
    private string _BtnCancelText = LocalizedStrings.Cancel;
    private string _BtnYesText = LocalizedStrings.yesBtn_Content;
    private string _BtnNoText = LocalizedStrings.noBtn_Content;

    /// <summary>
    /// Stays null until ThisAsembly is first read, then holds the cached assembly name.
    /// </summary>
    private string _thisAssembly;

    public string Caption { get; set; }
    public string UpperText { get; set; }
    public List<string> MonikerList { get; set; }
    public string LowerText { get; set; }
    public bool CheckBoxValue { get; set; }
    public string CheckBoxText { get; set; }

    public string BtnOkText
    {
      get { return _BtnOkText; }
      set { _BtnOkText = value; }
    }
    public string BtnCancelText
    {
      get { return _BtnCancelText; }
      set { _BtnCancelText = value; }
    }
    public string BtnYesText
    {
      get { return _BtnYesText; }
      set { _BtnYesText = value; }
    }
    public string BtnNoText
    {
      get { return _BtnNoText; }
      set { _BtnNoText = value; }
    }

    public MessageBoxImage Image { get; set; }
    public MessageBoxButton Buttons { get; set; }
    public Window Owner { get; set; }

    public string ThisAsembly
    {
      get
      {
        // Computed only once. For example, a Location ending in ProjectPlugin.dll yields
        // ProjectPlugin, which the pack URIs below use as their assembly segment.
        if( null == _thisAssembly )
        {
          string startupPath = Assembly.GetExecutingAssembly().Location;
          _thisAssembly = Path.GetFileNameWithoutExtension( startupPath );
        }
        return _thisAssembly;
      }
    }

    /// <summary>
    /// Image defaults to MessageBoxImage.None, so with no icon set every Is flag is false.
    /// </summary>
    public bool IsError
    {
      get
      {
        return Image == MessageBoxImage.Error;
      }
    }
    public bool IsInfo
    {
      get
      {
        return Image == MessageBoxImage.Information;
      }
    }
    public bool IsWarning
    {
      get
      {
        return Image == MessageBoxImage.Warning;
      }
    }
    public bool IsQuestion
    {
      get
      {
        return Image == MessageBoxImage.Question;
      }
    }
    /// <summary>
    /// Buttons defaults to MessageBoxButton.OK, so a model left unset shows only the OK button.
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
        return Buttons == MessageBoxButton.YesNo || Buttons == MessageBoxButton.YesNoCancel;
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
        return !string.IsNullOrEmpty( UpperText );
      }
    }
    public bool HaveLowerText
    {
      get
      {
        // A non-empty moniker list also counts as lower text, so the lower area is shown even when
        // LowerText is null or empty.
        return !string.IsNullOrEmpty( LowerText ) || HaveMonikerList;
      }
    }
    public bool HaveMonikerList
    {
      get
      {
        // A null list and an empty list are both treated as absent.
        return null != MonikerList && 0 < MonikerList.Count;
      }
    }
    public bool HaveCheckBox
    {
      get
      {
        return !string.IsNullOrEmpty( CheckBoxText );
      }
    }

    public string ProjectImage
    {
      get
      {
        // The assembly segment makes the image resolve from this assembly's resources rather than
        // the host application's, whatever the executing assembly is named.
        return string.Format( @"pack://application:,,,/{0};component/Images/project_16.png", ThisAsembly );
      }
    }
    public string ErrorImage
    {
      get
      {
        return string.Format( @"pack://application:,,,/{0};component/Images/Messagebox/error_32.png", ThisAsembly );
      }
    }
    public string InfoImage
    {
      get
      {
        return string.Format( @"pack://application:,,,/{0};component/Images/Messagebox/info_32.png", ThisAsembly );
      }
    }
    public string WarningImage
    {
      get
      {
        return string.Format( @"pack://application:,,,/{0};component/Images/Messagebox/warning_32.png", ThisAsembly );
      }
    }
    public string QuestionImage
    {
      get
      {
        return string.Format( @"pack://application:,,,/{0};component/Images/Messagebox/question_32.png", ThisAsembly );
      }
    }
  }
}
