/*
 * Adjusts AutoCAD's Attach Underlay dialog and supplies small path helpers to the rest of the
 * add-in. IsFormRecognized checks whether a window handle belongs to a WinForms control named
 * AttachUnderlayDialog. ProcessForm then walks that dialog's named child panels to disable its
 * Browse button and its path type combo box. The remaining methods return an entry of the recent
 * document list, hand out the pending file held in MenuCommandHandler.FileToOpen once, and
 * override the publish save-list confirmation. One shared instance is created on first access to
 * Instance.
 */
using System;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;

namespace ODMAManagedArx
{
    public class UnderlayFormProcessor
    {
        // Singleton instance
        private static UnderlayFormProcessor m_Instance;
        /// <summary>
        /// These must equal the Name values of the dialog's controls; a control whose name differs
        /// is simply not found and stays enabled.
        /// </summary>
        private const string strPanelNameAndBrowse    = "panelNameandBrowse";
        private const string strPanelInsertionInfo    = "panelInsertionInfo";
        private const string strGroupBoxPathType      = "groupBoxPathType";
        private const string strComboBoxPathType      = "comboBoxPathType";
        private const string strButtonBrowse          = "buttonBrowse";
        private const string strUnderlayDialogName    = "AttachUnderlayDialog";

        static UnderlayFormProcessor()
        {
        }

        public UnderlayFormProcessor()
        {
        }

        public static UnderlayFormProcessor Instance
        {
            get
            {
                // create instance if we haven't yet.
                if (null == m_Instance)
                {
                    m_Instance = new UnderlayFormProcessor();
                }
                return m_Instance;
            }
        }

        public bool IsFormRecognized(IntPtr iHWND)
        {
            Control xControl = Control.FromHandle(iHWND);
            if (xControl != null && strUnderlayDialogName == xControl.Name)
                return true;
            return false;
        }

        public void ProcessForm(IntPtr iHWND)
        {
            // Control.FromHandle gives null for a handle that is not a WinForms control, so this
            // should only receive handles that IsFormRecognized accepted.
            Control xControl = Control.FromHandle(iHWND);
            foreach (Control xC in xControl.Controls)
            {
                if (strPanelNameAndBrowse == xC.Name)
                {
                    foreach(Control child in xC.Controls)
                    {
                        if (strButtonBrowse == child.Name)
                        {
                            //This disables the Browse button all together.
                            child.Enabled = false;
                            break;
                        }
                    }
                }
                else if (strPanelInsertionInfo == xC.Name)
                {
                    foreach (Control xC2 in xC.Controls)
                    {
                        if (strGroupBoxPathType == xC2.Name)
                        {
                            foreach (Control xC3 in xC2.Controls)
                            {
                                if (strComboBoxPathType == xC3.Name)
                                {
                                    ComboBox xCB = (ComboBox)xC3;
                                    if (xCB != null)
                                    {
                                        //This disables the Path Type option.
                                        xCB.Enabled = false;
                                        break;
                                    }
                                }
                            }
                            // Only the first group box with the matching name is searched; the
                            // loop stops there whether or not the combo box was found.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The index is zero-based over the enumeration order of RecentDocuments: 0 returns the
        /// first entry and 2 the third, while a negative index or one past the last entry returns
        /// an empty string.
        /// </summary>
        public string GetRecentDocPath(int iIndex)
        {
            int counter = 0;
            foreach(RecentDocument recentDoc in Autodesk.AutoCAD.ApplicationServices.Core.Application.RecentDocuments)
            {
                if (counter == iIndex)
                    return recentDoc.Path;
                ++counter;
            }
            return "";
        }

        public string GetSelectedDocPath()
        {
            // The pending file name is consumed: it is cleared before returning, so a second call
            // returns an empty string until FileToOpen is set again.
            if (!String.IsNullOrEmpty(MenuCommandHandler.FileToOpen))
            {
                string result = MenuCommandHandler.FileToOpen;
                MenuCommandHandler.FileToOpen="";
                return result;
            }
            return "";
        }
        public void DisablePublishSaveConfirmation(bool Disable)
        {
            // the value is stored in inverted form in the setting
            Utils.AcadUtils.OverrideTaskDialogResult("AcPublish.SaveSheetList", 7, !Disable);
        }
    }
}
