using System;
using System.Collections;
using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Wrapper for Revit BasicFileInfo class
  /// </summary>
  public class RevitBasicFileInfo
  {
    #region Public static members
    private static string m_sWorkSharing = "Worksharing";
    private static string m_sRevitBuild = "Revit Build";
    private static string m_sCentralFilePath = "Central File Path";
    private static string m_sCentralModelPath = "Central Model Path";
    private static string m_sUsername = "Username";
    private static string m_sLastSavePath = "Last Save Path";
    private static string m_sOpenWorksetDefault = "Open Workset Default";

    private static string m_sNotEnabled = "Not enabled";
    private static string m_sLocalCopy = "Local";
    private static string m_sCentral = "Central";
    private static string m_s2008 = "2008";
    private static string m_s2007 = "2007";
    private static string m_sAutodesk = "Autodesk";
    private static string m_sBuild = "Build:";
    #endregion

    #region Public constructors
    public RevitBasicFileInfo()
    {
      m_htbProperties = null;
      m_bIsValid = false;
      m_sFilePath = "";
      m_bFileLocked = false;
    }
    #endregion

    #region Public properties
    /// <summary>
    /// Checks whether this info is valid
    /// </summary>
    public bool Valid { get { return m_bIsValid; } }

    /// <summary>
    /// Checks whether opened file is workshared.
    /// </summary>
    public bool WorkShared
    {
      get
      {
        // search for the row "Worksharing" in hash table
        if (true == m_htbProperties.ContainsKey(m_sWorkSharing))
        {
          return ((string)m_htbProperties[m_sWorkSharing] == m_sNotEnabled ? false : true);       // i.e. if worksharing is enabled
        }
        else
        {
          return false;           // if the row doesn't exist, the file is not workshared
        }
      }
    }

    /// <summary>
    /// Path of central file of this file.
    /// <remarks>Empty if WorkShared = false.</remarks>
    /// </summary>
    public string CentralFilePath
    {
      get
      {
        // search for the row "Central File Path" in hash table
        if (true == m_htbProperties.ContainsKey(m_sCentralFilePath))
        {
          return (string)m_htbProperties[m_sCentralFilePath];
        }

        if (true == m_htbProperties.ContainsKey(m_sCentralModelPath))
        {
          return (string)m_htbProperties[m_sCentralModelPath];
        }

        return "";
      }
    }

    /// <summary>
    /// Revit build and version.
    /// <remarks>e.g. 2009 (Build: 20081005_1515)</remarks>
    /// </summary>
    public string RevitBuild
    {
      get
      {
        // search for the row "Revit Build" in hash table
        if (true == m_htbProperties.ContainsKey(m_sRevitBuild))
        {
          return (string)m_htbProperties[m_sRevitBuild];
        }
        else
        {
          return "";
        }
      }
    }

    /// <summary>
    /// User name under which the file has been saved.
    /// </summary>
    public string Username
    {
      get
      {
        // return the value corresponding to "Username" key
        if (true == m_htbProperties.ContainsKey(m_sUsername))
        {
          return (string)m_htbProperties[m_sUsername];
        }

        return "";
      }
    }

    /// <summary>
    /// Last save path.
    /// </summary>
    public string LastSavePath
    {
      get
      {
        // return the value corresponding to "LastSavePath" key
        if (true == m_htbProperties.ContainsKey(m_sLastSavePath))
        {
          return (string)m_htbProperties[m_sLastSavePath];
        }

        return "";
      }
    }

    /// <summary>
    /// Open workset default.
    /// </summary>
    public int OpenWorksetDefault
    {
      get
      {
        // return the value corresponding to "OpenWorksetDefault" key
        int iResult = -1;
        Exception ex = null;
        if (true == m_htbProperties.ContainsKey(m_sOpenWorksetDefault))
        {
          try
          {
            iResult = int.Parse((string)m_htbProperties[m_sOpenWorksetDefault]);
          }
          catch(Exception e)
          {
            ex = e;
            DS.Logger.WriteError(ex.Message);
          }
        }

        return iResult;
      }
    }

    /// <summary>
    /// Checks whether opened file is local copy of workshared model.
    /// </summary>
    public bool LocalCopy
    {
      get
      {
        // search for the row "Worksharing" in hash table
        if (true == m_htbProperties.ContainsKey(m_sWorkSharing))
        {
          return ((string)m_htbProperties[m_sWorkSharing] == m_sLocalCopy ? true : false);        // if worksharing has Local value
        }
        else
        {
          return false;           // if the row doesn't exist, the file is not workshared and is therefore central
        }
      }
    }

    /// <summary>
    /// Checks whether opened file is central
    /// </summary>
    public bool Central
    {
      get
      {
        // search for the row "Worksharing" in hash table
        if (true == m_htbProperties.ContainsKey(m_sWorkSharing))
        {
          return ((string)m_htbProperties[m_sWorkSharing] == m_sCentral ? true : false);        // if worksharing has Central value
        }
        else
        {
          return false;           // if the row doesn't exist, the file is not workshared and is therefore not central; workshared files always contain info in "Worksharing" row
        }
      }
    }

    /// <summary>
    /// Actual central file version.
    /// </summary>
    public int FileVersion
    {
      get
      {
        // search for the row "Revit Build" in hash table
        string sRevitBuild = (string)m_htbProperties[m_sRevitBuild];
        if (null == sRevitBuild)
        {
          return -1;
        }

        string sFIRSTFourDGTVer;
        {
          if ((sRevitBuild.StartsWith(m_s2008)) || (sRevitBuild.StartsWith(m_s2007)))
          {
            sFIRSTFourDGTVer = sRevitBuild.Substring(0, 4);
          }
          else
          {
            if (sRevitBuild.StartsWith(m_sAutodesk))
            {
              // parse string
              int iPos = sRevitBuild.IndexOf(m_sBuild);
              if (-1 == iPos)
              {
                return -1;
              }

              // get part of text before "Build"
              string sRevitBuildPart = sRevitBuild.Substring(0, iPos);

              // parse the year
              for (int iVer = 2009; iVer < 2020; iVer++)
              {
                if (-1 != sRevitBuildPart.LastIndexOf(" " + iVer + " "))
                {
                  // year found
                  return iVer - 1;
                }
              }

              return -1;
            }
            else
            {
              return -1;
            }
          }
        }

        // convert string to int
        try
        {
          return int.Parse(sFIRSTFourDGTVer);
        }
        catch (Exception)
        {
          return -1;
        }
      }
    }

    /// <summary>
    /// Checks whether file version number is correct (i.e. equals to Revit application version number).
    /// </summary>
    public bool FileVersionCorrect
    {
      get
      {
        int iFileVersion = FileVersion;
        if (-1 == iFileVersion)
        {
          return false;
        }

        int iAppVersion;

        {
          try
          {
            iAppVersion = int.Parse(RevitPlugin.Instance.GetApplication().VersionNumber);
          }
          catch (Exception)
          {
            return false;
          }

          return (iFileVersion < iAppVersion ? true : false);
        }
      }
    }

    /// <summary>
    /// Checks whether: Central model version number equals to Revit application version number + 1
    /// For use by a Revit client update ... in this case the user can't continue without
    /// updating the Revit client.
    /// </summary>
    public bool FileVersionOlder
    {
      get
      {
        int iFileVersion = FileVersion;
        if (-1 == iFileVersion)
        {
          return false;
        }

        int iAppVersion;
        try
        {
          iAppVersion = int.Parse(RevitPlugin.Instance.GetApplication().VersionNumber);
        }
        catch (Exception)
        {
          return false;
        }

        return (iFileVersion < iAppVersion - 1 ? true : false);
      }
    }

    /// <summary>
    /// Checks whether user name is correct (makes sence only for Local Copy).
    /// </summary>
    public bool UserNameCorrect
    {
      get
      {
        if (this.LocalCopy)
        {
          // only local copy should be tested against username
          return ((this.Username.ToLower() == Utils.RevitUserName.ToLower()) ? true : false);
        }

        return true;
      }
    }

    /// <summary>
    /// Checks whether file has write permissions.
    /// </summary>
    public bool FileLocked
    {
      get
      {
        return m_bFileLocked;
      }
    }
    #endregion

    private System.Collections.Hashtable m_htbProperties;
    private bool m_bIsValid;
    private string m_sFilePath;
    private bool m_bFileLocked;
  }
}
