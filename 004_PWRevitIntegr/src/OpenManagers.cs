/*
 * Reads a Revit file's basic properties from a key/value table, derives worksharing, version and
 * user checks from them, and turns an element's UniqueId into a numeric id. Each
 * RevitBasicFileInfo getter looks up one key and falls back to an empty string, false or -1 when
 * the key is missing. FileVersion parses a year out of the build text, and FileVersionCorrect and
 * FileVersionOlder compare that year with the running application's VersionNumber.
 */
using System;
using System.IO;
using System.Collections;
using System.Windows.Forms;

using Autodesk.Revit.DB;

using DocumentStorage;


namespace PWRevitIntegr
{
	#region 		RevitBasicFileInfo  ---------------------------------------------------------
	public class RevitBasicFileInfo
	{
		public RevitBasicFileInfo()
		{
			m_htbProperties = null;
			m_bIsValid = false;
			m_sFilePath = "";
            m_bFileLocked = false;
		}


        /// <summary>
        /// Get File Valid.
        /// </summary>
        public bool Valid { get { return m_bIsValid; } }

        /// <summary>
		/// Get File WorkShared.
		/// </summary>
		public bool WorkShared
		{
			get
			{
				// Any value other than the exact not-enabled text, including Local and Central,
				// counts as workshared.
				if (m_htbProperties.ContainsKey(m_sWorkSharing) == true)
				{
					return ((string)m_htbProperties[m_sWorkSharing] != m_sNotEnabled);
				}
				return false;
			}
		}

		/// <summary>
		/// Get File Central path.
		/// </summary>
		public string CentralFilePath
		{
			get
			{
				// The central file path key wins; the central model path key is used only when the
				// first key is absent.
				if (m_htbProperties.ContainsKey(m_sCentralFilePath) == true)
				{
					return (string)m_htbProperties[m_sCentralFilePath];
				}
				if (m_htbProperties.ContainsKey(m_sCentralModelPath) == true)
				{
					return (string)m_htbProperties[m_sCentralModelPath];
				}
				return "";
			}
		}

		/// <summary>
		/// Get Revit Build Info.
		/// </summary>
		public string RevitBuild
		{
			get
			{
				if (m_htbProperties.ContainsKey(m_sRevitBuild) == true)
				{
					return (string)m_htbProperties[m_sRevitBuild];
				}
				return "";
			}
		}

		/// <summary>
		/// Get Info about Last File's saver.
		/// </summary>
		public string Username
		{
			get
			{
				if (m_htbProperties.ContainsKey(m_sUsername) == true)
				{
					return (string)m_htbProperties[m_sUsername];
				}
				return "";
			}
		}

		/// <summary>
		/// Get File Path to Last Save.
		/// </summary>
		public string LastSavePath
		{
			get
			{
				if (m_htbProperties.ContainsKey(m_sLastSavePath) == true)
				{
					return (string)m_htbProperties[m_sLastSavePath];
				}
				return "";
			}
		}

		/// <summary>
		/// Get File Open Workset Default Setting.
		/// </summary>
		public int OpenWorksetDefault
		{
			get
			{
                int lRetVal = -1;
                Exception pEx = null;
				// -1 means the key is missing or its text is not an integer; a parse failure is
				// also logged.
				if (m_htbProperties.ContainsKey(m_sOpenWorksetDefault) == true)
				{
				    try
				    {
				        lRetVal = System.Int32.Parse((string)m_htbProperties[m_sOpenWorksetDefault]);
				    }
				    catch(Exception ex)
				    {
                        pEx = ex;
                        Logger.WriteError(pEx.Message);
				    }
				}
				return lRetVal;
			}
		}

		/// <summary>
		/// Show the document is Central or Local copy.
		/// </summary>
		public bool LocalCopy
		{
			get
			{
				if (m_htbProperties.ContainsKey(m_sWorkSharing) == true)
				{
					return ((string)m_htbProperties[m_sWorkSharing] == m_sLocalCopy);
				}
				return false;
			}
		}

		/// <summary>
		/// Show the document is Central or Local copy.
		/// </summary>
		public bool Central
		{
			get
			{
				if (m_htbProperties.ContainsKey(m_sWorkSharing) == true)
				{
					return ((string)m_htbProperties[m_sWorkSharing] == m_sCentral);
				}
				return false;
			}
		}

		/// <summary>
		/// Get the file's version year from the Revit Build Info.
		/// </summary>
		public int FileVersion
		{
			get
			{
				// Unlike the other getters this reads the build key without checking that it
				// exists, so the key must be in the table.
				string sBuild = (string)m_htbProperties[m_sRevitBuild];
				string sFileYear = null;
				// Builds that start with one of these years are read directly: "2008 ..." gives
				// 2008.
				if (sBuild.StartsWith(m_s2008) == true ||
					sBuild.StartsWith(m_s2007) == true)
				{
					sFileYear = sBuild.Substring(0, 4);
				}
				else if (sBuild.StartsWith(m_sAutodesk) == true)
				{
					int nBuildPos;
					nBuildPos = sBuild.IndexOf(m_sBuild);

					if (nBuildPos == -1)
					{
						return -1;
					}

					string sPart = sBuild.Substring(0, nBuildPos);

					int nYear;

					// Searches the text before "Build:" for a year between 2009 and 2019 set off
					// by spaces, and returns one less than the first match: "Autodesk Revit 2012
					// Build: ..." gives 2011.
					for (nYear = 2009; nYear < 2020; nYear++)
					{
						if (sPart.LastIndexOf(" " + nYear.ToString() + " ") >= 0)
						{
							return (nYear - 1);
						}
					}
				}
				else
				{
					return -1;
				}
				
				// Reached with a null year when the Autodesk loop finds nothing; Int32.Parse then
				// throws and the result is -1.
				Int32 lRetVal; 
				try
				{
					lRetVal = Int32.Parse(sFileYear);
				}
				catch (Exception)
				{
					lRetVal = -1;
				}
				return lRetVal;				
			}
		}

		public bool FileVersionCorrect
		{
			get
			{
				int lFileYear = FileVersion;
				if (lFileYear == -1)
				{
					return false;
				}
				
				bool bRetVal;
				int lAppYear;
				try
				{
					lAppYear = Int32.Parse(RevitPlugin.Instance.GetApplication().VersionNumber);
				}
				catch (Exception)
				{
					bRetVal = false;
					return bRetVal;
				}
				
				// Strict comparison: with VersionNumber "2013", a file year of 2012 passes and
				// 2013 does not; an unparsable VersionNumber gives false.
				return (lFileYear < lAppYear);
			}
		}

		public bool FileVersionOlder
		{
			get
			{
				int lFileYear = FileVersion;
				if (lFileYear == -1)
				{
					return false;
				}
				
				bool bRetVal;
				int lPrevAppYear;				
				try
				{
					lPrevAppYear = Int32.Parse(RevitPlugin.Instance.GetApplication().VersionNumber) - 1;
				}
				catch (Exception)
				{
					bRetVal = false;
					return bRetVal;
				}
				
				// Compared against the application year minus one: with "2013", a file year of
				// 2011 passes and 2012 does not.
				return (lFileYear < lPrevAppYear);
			}
		}

		/// <summary>
		/// Get info about File's owner.
		/// </summary>
		public bool UserNameCorrect
		{
			get
			{
				// compare registred user name with user name from Revit file Properties
				if (LocalCopy == false)
				{
					return true;
				}
				// Case-insensitive, because both sides are lowered before comparing.
				return (Username.ToLower() == Utils.RevitUserName.ToLower());
			}
		}

        /// <summary>
        /// Get State if documents File Locked.
        /// </summary>
        public bool FileLocked { get { return (m_bFileLocked); } }
	

	
		static string	m_sWorkSharing 			= "Worksharing";
		static string	m_sRevitBuild 			= "Revit Build";
		static string	m_sCentralFilePath 		= "Central File Path";
		static string	m_sCentralModelPath 	= "Central Model Path";
		static string	m_sUsername 			= "Username";
		static string	m_sLastSavePath 		= "Last Save Path";
		static string	m_sOpenWorksetDefault	= "Open Workset Default";
		static string	m_sNotEnabled			= "Not enabled";
		static string	m_sLocalCopy			= "Local";
		static string	m_sCentral				= "Central";
		static string	m_s2008					= "2008";
		static string	m_s2007					= "2007";
		static string	m_sAutodesk				= "Autodesk";
		static string	m_sBuild				= "Build:";
		
		Hashtable		m_htbProperties;
		bool			m_bIsValid;
		string 			m_sFilePath;
		bool			m_bFileLocked;
	}
	#endregion		RevitBasicFileInfo  ---------------------------------------------------------
	#region		RevitLinks			-----------------------------------------------------------
	
	public class RevitLinks
	{
		public static ulong GetElementID(Autodesk.Revit.DB.Element pElem)
		{
			ulong lRetVal = 0;
			// Dashes are removed before splitting. A 45-character id with five dashes leaves 40
			// hex digits, split into 16, 16 and 8, and the three parsed parts are XORed together.
			// Ids shorter than 40 characters give 0, and non-hex characters make Convert.ToUInt64
			// throw.
			if (string.IsNullOrEmpty(pElem.UniqueId) == false &&
				pElem.UniqueId.Length >= 40)
			{
				string sUniqueId;
				sUniqueId = pElem.UniqueId.Replace("-", "");
				ulong lPart0 = Convert.ToUInt64(sUniqueId.Substring(0, 16), 16);
				ulong lPart2 = Convert.ToUInt64(sUniqueId.Substring(16, 16), 16);
				lRetVal = Convert.ToUInt64(sUniqueId.Substring(32), 16) ^ lPart2 ^ lPart0;
			}
			return lRetVal;
		}

	}
	#endregion	RevitLinks			-----------------------------------------------------------
}
