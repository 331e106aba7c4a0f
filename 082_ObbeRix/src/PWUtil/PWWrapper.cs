using System;
using System.Windows.Forms;
using System.IO;
using WelriLia;

namespace PWUtil
{
    /// <summary>
    /// Handles interaction with the Powerplant API.
    /// </summary>
    public partial class PWWrapper
    {
        public static unsafe string
        SqlSelectGetData( int in_row, int in_column)
        {
            char* dataPtr = Module1.aaApi_SqlSelectGetData(in_row, in_column);
            string result = new string(dataPtr);
            return (result);
        }

        /// <summary>
        /// Returns the project ID, as a string, for the given document guid.
        /// </summary>
        /// <param name="in_docGuid"></param>
        /// <returns></returns>
		public static string 
        GetProjectGuidID(string in_docGuid)
        {
            int projectID = -1;
            int documentID = -1;

            if (!GetProjIDAndDocID(in_docGuid, ref projectID, ref documentID))
            {
                return (null);
            }

            return Convert.ToString(projectID);
        }

        public static unsafe string 
        GetWorkingDirectory(int in_projectID)
        {
            string workingDir, sep;
            string rwWorkingDir = GetWorkingDirectorySetting();

            if (Module1.aaApi_SelectProject(in_projectID) != 1)
            {
                return (null);
            }

            // Get the Project Path instead of the Global setting for the cache folder
            char* dataPtr = Module1.aaApi_GetProjectStringProperty(14, 0);
            string prjPath = new string(dataPtr);

            sep = @"\";
            workingDir = (rwWorkingDir.Replace(@"/", sep)) + sep + prjPath;

            // Check if the directory already exists, if it does then do nothing, 
            // if not create it. 
            if (!Directory.Exists(workingDir))
            {
                Directory.CreateDirectory(workingDir);
            }

            return workingDir;
        }

        /// <summary>
        /// Removes control characters from the input string.
        /// </summary>
        /// <param name="in_str"></param>
        /// <returns></returns>
		public static string StripControlChar(string in_str)
        {
            int index;
            string output = "";

            index = 0;
            if ( 0 < in_str.Length )
            {
                do
                {
                    if ( false == Char.IsControl(in_str[index]) )
                    {
                        output += in_str[index];
                    }
                    index++;
                }
                while ( index < in_str.Length );
            }

            return output;
        }

        public static void ShowErrorMessage(string errorMsgId)
        {
            string displayStr = null;
            string title = null;

            try
            {
                title = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("ErrGenericTitle");
                // If the message starts with a @, it is not a message id, so skip the resource indirection
                if (0 == errorMsgId.IndexOf("@"))
                    displayStr = errorMsgId.Substring(1);
                else
                    displayStr = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString(errorMsgId);
            }
            catch (Exception)
            {
                // do nothing if failed
            }

            if (null == displayStr)
            {
                displayStr = errorMsgId;
            }
            if (null == title)
            {
                title = "Error";
            }


            MessageBox.Show(displayStr, title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
        }

        public static DialogResult ShowMessageBox(MessageBoxButtons buttons, string msgId, MessageBoxIcon icon)
        {
            string title = null;
            string displayStr = null;

            try
            {
                title = DranoTo.KNSystem.ProductLongTitle;
                // If the message starts with a @, it is not a message id, so skip the resource indirection
                if (0 == msgId.IndexOf("@"))
                    displayStr = msgId.Substring(1);
                else
                    displayStr = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString(msgId);
            }
            catch (Exception)
            {
                // do nothing if failed
            }

            if (null == displayStr)
            {
                displayStr = msgId;
            }
            if (null == title)
            {
                title = "ProjectWise Dependency Service";
            }


            return (MessageBox.Show(displayStr, title, buttons, icon));
        }

        /// <summary>
        /// Logs in into the ProjectWise server as an Admin user
        /// </summary>
        public static unsafe int DoAdminLogin()
        {
            return (Module1.aaApi_LoginDlgExt(null,
                                              null,
                                              65536u,
                                              null,
                                              null,
                                              null,
                                              null,
                                              null));
        }

        /// <summary>
        /// Terminates PW login session
        /// </summary>
        public static unsafe int DoLogout()
        {
            return Module1.aaApi_LogoutByHandle(null);
        }

        /// <summary>
        /// Inits the Powerplant API.
        /// </summary>
		public static void 
        InitPWApi()
        {
            Module1.aaApi_Initialize(0);
        }

        private static string 
        FmtVersionFraction(int num)
        {
            string formatted = Convert.ToString(num);
            if (2 > formatted.Length)
                formatted = "0" + formatted;
            return (formatted);
        }
    }
}
