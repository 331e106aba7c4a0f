/*
 * Provides AutoCAD user-interface helpers through a lazily created single instance. It recognizes
 * the attach-underlay dialog by its control name and disables its browse button and path-type
 * combo box. It returns a recent-document path by position, and it hands out the pending
 * MenuCommandHandler.FileToOpen exactly once. It also suppresses the publish save-sheet-list
 * confirmation by overriding its stored hideable-dialog result, keeping the previous result in
 * publishresult so that a later call can restore it.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Windows;
using Autodesk.AutoCAD;
using Autodesk.Internal.Windows;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.ApplicationServices.Core;


namespace ODMAManagedArx
{
    public class UnderlayFormProcessor
    {
        #region Members

        const string strPanelNameAndBrowse = "panelNameandBrowse";
        const string strPanelInsertionInfo = "panelInsertionInfo";
        const string strGroupBoxPathType = "groupBoxPathType";
        const string strComboBoxPathType = "comboBoxPathType";
        const string strButtonBrowse = "buttonBrowse";
        const string strUnderlayDialogName = "AttachUnderlayDialog";

        // Constant value of the setting key.
        const string settingKey = "AcPublish.SaveSheetList";
        /// <summary>
        /// Result written into the hideable-dialog entry so that the save-sheet-list confirmation
        /// is answered without being shown.
        /// </summary>
        const int publishDoNotSaveResult = 7;

        static UnderlayFormProcessor m_Instance;
        /// <summary>
        /// Result saved by DisablePublishSaveConfirmation(true); -1 means no entry existed
        /// beforehand, so re-enabling removes the entry instead of restoring a value.
        /// </summary>
        private int publishresult = -1;

        #endregion

        #region Constructors

        public UnderlayFormProcessor()
        {
        }

        #region Instance property
        public static UnderlayFormProcessor Instance
        {
            // note: not thread safe!
            get
            {
                if (m_Instance == null)
                {
                    m_Instance = new UnderlayFormProcessor();
                }
                return m_Instance;
            }
        }

        #endregion

        #endregion
        public bool IsFormRecognized(IntPtr iHWND)
        {
            Control formInstance = Control.FromHandle(iHWND);
            // Control.FromHandle gives null for a window that is not a managed control, so such
            // handles are rejected.
            return formInstance != null && strUnderlayDialogName == formInstance.Name;
        }

        /// <summary>
        /// ProcessForm
        /// </summary>
        /// <param name="iHWND"></param>

        public void ProcessForm(IntPtr iHWND)
        {
            // Expects a handle that IsFormRecognized accepted, because the loop dereferences the
            // control without a null check.
            Control formInstance = Control.FromHandle(iHWND);
           foreach (Control c in formInstance.Controls)
           {
               // The browse button is searched for only among the direct children of the
               // name-and-browse panel; the search stops at the first match.
               if (strPanelNameAndBrowse == c.Name)
               {
                   foreach (Control buttonControl in c.Controls)
                   {
                       if (strButtonBrowse == buttonControl.Name)
                       {
                           buttonControl.Enabled = false;
                            break;
                        } 
                    }
                }
               
               if (strPanelInsertionInfo == c.Name)
               {
                   foreach (Control gk in c.Controls)
                   {
                       // The combo box sits two levels deep, inside the path-type group box within
                       // the insertion-info panel. The search ends after the first matching group
                       // box, whether or not a combo box was found in it.
                       if (strGroupBoxPathType == gk.Name)
                      {
                          foreach(Control comboControl in gk.Controls)
                          {
                              if (strComboBoxPathType == comboControl.Name)
                              {
                                  ComboBox comboControlInstance;
                                  comboControlInstance = (ComboBox)comboControl;
                                  if (comboControlInstance != null)
                                  {
                                      comboControlInstance.Enabled = false;
                                      break;
                                  }
                              } 
                          }
                          break;
                      }
                   }
               }
           }

        }

        /// <summary>
        /// GetRecentDocPath
        /// </summary>
        /// <param name="iIndex"></param>
        /// <returns></returns>
        public string GetRecentDocPath(int iIndex)
        {
            int index = 0;
            // The enumeration is walked while counting positions; for example, index 2 returns the
            // third entry. A negative or out-of-range index returns an empty string.
            foreach (RecentDocument recentDoc in Autodesk.AutoCAD.ApplicationServices.Core.Application.RecentDocuments)
            {
                if (index == iIndex)
                {
                    return recentDoc.Path;
                }
                ++index;
            }
           return "";
        }

        /// <summary>
        /// GetSelectedDocPath
        /// </summary>
        /// <returns></returns>
        public string GetSelectedDocPath()
        {
            // The pending path is consumed: it is cleared before it is returned, so a second call
            // gets an empty string until a new path is set.
            if (!string.IsNullOrEmpty(MenuCommandHandler.FileToOpen))
            {
                // Retrieve the saved FileToOpen and return.
                string temp = MenuCommandHandler.FileToOpen;
                MenuCommandHandler.FileToOpen = "";
                return temp;
            }
            return "";
        }

        /// <summary>
        /// DisablePublishSaveConfirmation
        /// </summary>
        /// <param name="Disable"></param>
        public void DisablePublishSaveConfirmation(bool Disable)
        {
            // Get the dictionary for outstanding task dialogs.
            HideableDialogSettingsDictionary hideDialogDictionary = Autodesk.Windows.TaskDialog.HideableDialogSettingsDictionary;

            if (Disable)
            {
                // The user wants to turn off the save dialog
                if (hideDialogDictionary.ContainsKey(settingKey))
                {
                    // Any existing result is saved before the override. For example, a stored
                    // result of 3 is kept in publishresult and replaced by publishDoNotSaveResult
                    // until the dialog is enabled again.
                    publishresult = hideDialogDictionary[settingKey].Result;
                    hideDialogDictionary[settingKey].Result = publishDoNotSaveResult;
                }
                else
                {
                    // A new entry is added, and the -1 marker records that the entry was created
                    // here.
                    publishresult = -1;

                    HideableDialogSettings dialogSettings = new HideableDialogSettings();
                    dialogSettings.Result = publishDoNotSaveResult;
                    dialogSettings.Id = settingKey;
                    hideDialogDictionary.Add(settingKey, dialogSettings);
                }
            }
            else
            {
                // The user wants to see save confirmation dialog
                if (hideDialogDictionary.ContainsKey(settingKey))
                {
                    // An entry added by the disable call is removed; otherwise, the saved result
                    // is written back. If no entry exists, nothing is changed.
                    if (publishresult == -1)
                    {
                        hideDialogDictionary.Remove(settingKey);
                    }
                    else
                    {
                        hideDialogDictionary[settingKey].Result = publishresult;
                    }

                }
            }
        }
    }
}
