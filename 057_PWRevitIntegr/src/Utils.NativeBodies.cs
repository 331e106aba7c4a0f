// Members of the add-in's helpers whose bodies were native and are in no copy, written from their callers.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Automation;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using DS;

namespace PWRevitIntegr
{
    public partial class Utils
    {
        /// <summary>A value of the host's settings file (Revit.ini: <c>[section] key=value</c>) in the user's
        /// application data, or null.</summary>
        internal static string GetRevitSettingValue(string sSection, string sKey)
        {
            string sVersion = RevitPlugin.Instance.GetApplication()?.VersionNumber ?? "";
            string sIni = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk", "Revit", "Autodesk Revit " + sVersion, "Revit.ini");
            if (!File.Exists(sIni))
                return null;
            string section = null;
            foreach (string raw in File.ReadAllLines(sIni))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                    section = line.Substring(1, line.Length - 2);
                else if (string.Equals(section, sSection, StringComparison.OrdinalIgnoreCase) && line.Contains("="))
                {
                    int i = line.IndexOf('=');
                    if (string.Equals(line.Substring(0, i).Trim(), sKey, StringComparison.OrdinalIgnoreCase))
                        return line.Substring(i + 1).Trim();
                }
            }
            return null;
        }

        /// <summary>When the host's shared-parameter file is a document of the data source, its local copy is
        /// brought up to date from there; when it cannot be, the user is told (unless silent).</summary>
        internal static void UpdateSharedParametersFile(bool bSilent)
        {
            var app = RevitPlugin.Instance.GetApplication();
            string current = app?.SharedParametersFilename;
            if (string.IsNullOrEmpty(current) || !DS.DocStorage.Instance.IsPathPointsToWorkDir(current))
                return;
            DS.DsDocument oDoc = DS.DocStorage.Instance.GetDocumentByAppPath(current);
            if ((null == oDoc || !oDoc.UpdateLocalCopy()) && !bSilent)
                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.NotPWDocumentWarning, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>Before a synchronization with central: the central file of the document is locked in the data
        /// source; false stops the synchronization.</summary>
        internal static bool UpdateCentralFile_Before(long lDocID)
        {
            DS.DsDocument oDoc = DS.DocStorage.Instance.GetDocumentByID(lDocID);
            if (null == oDoc)
                return true;
            DS.DsDocument oCentral = DS.DocType.LocalCopy == oDoc.DocType ? oDoc.CentralFile : oDoc;
            return null == oCentral || DS.ErrStatus.OK == oCentral.LockDocument();
        }
    }

    public partial class Utils
    {
        /// <summary>Before a command that writes the central file's permissions: its permission files are checked
        /// out; when they cannot be, the user is told (unless silent) and false stops the command.</summary>
        internal static bool UpdatePermissions_Before(long lCentralDocID, bool bNotify)
        {
            DS.DsDocument oCentral = DS.DocStorage.Instance.GetDocumentByID(lCentralDocID);
            if (null == oCentral)
                return false;
            if (DS.ErrStatus.OK == oCentral.CheckoutPermissionDocuments())
                return true;
            if (bNotify)
                MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.PermissionFilesCreateError, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return false;
        }

        /// <summary>After such a command: the permission files go back to the data source.</summary>
        internal static void UpdatePermissions_After(long lCentralDocID)
        {
            DS.DsDocument oCentral = DS.DocStorage.Instance.GetDocumentByID(lCentralDocID);
            if (null != oCentral)
                oCentral.UpdateAllPermissionsDocumentsOnDms(false, true);
        }
    }

    public partial class NotificationMsgBox
    {
        private void ShowMsgBox(string sText, string sTitle, MessageBoxIcon eIcon)
        {
            MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), sText, sTitle, MessageBoxButtons.OK, eIcon);
        }
    }

    public partial class Decals
    {
        /// <summary>Decals are handled when the extra feature is switched on (HKCU, <see cref="Constants.EnableDecalsRegKey"/>).</summary>
        public static bool IsDecalsSupported
        {
            get
            {
                if (null == m_bIsDecalsSupported)
                {
                    using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Constants.EnableDecalsRegKey))
                        m_bIsDecalsSupported = string.Equals(key?.GetValue(Constants.EnableDecalsRegValue) as string, Constants.DecalsEnabledValue, StringComparison.OrdinalIgnoreCase);
                }
                return (bool)m_bIsDecalsSupported;
            }
        }
    }

    public partial class LinksListBox
    {
        /// <summary>The title line of a link: right of the status icon, on the first line of the item.</summary>
        private System.Drawing.Rectangle GetTitleRectangleByLinkIndex(int index, int width)
        {
            System.Drawing.Rectangle icon = GetStatusIconRectangleByLinkIndex(index);
            System.Drawing.Rectangle rect = icon;
            rect.X = icon.Right + m_horizontalSpace;
            rect.Width = 0 != width ? width : TextRenderer.MeasureText(Items[index].ToString(), m_titleFont).Width;
            rect.Height = m_titleFont.Height;
            return rect;
        }

        /// <summary>The file-system path line: under the title.</summary>
        private System.Drawing.Rectangle GetPathFilesystemRectangleByLinkIndex(int index, int width)
        {
            System.Drawing.Rectangle rect = GetTitleRectangleByLinkIndex(index, width);
            rect.Y += m_titleFont.Height + m_horizontalSpace;
            rect.Height = m_regularFont.Height;
            rect.Width = 0 != width ? width : GetItemRectangle(index).Right - rect.X;
            return rect;
        }

        /// <summary>The data-source path line: under the file-system path.</summary>
        private System.Drawing.Rectangle GetPathPWMonikerRectangleByLinkIndex(int index, int width)
        {
            System.Drawing.Rectangle rect = GetPathFilesystemRectangleByLinkIndex(index, width);
            rect.Y += m_regularFont.Height + m_horizontalSpace;
            return rect;
        }

        /// <summary>The pointer moved: the tooltip shows the text of the link under it, or hides.</summary>
        private void InvalidateTooltip(System.Drawing.Point p)
        {
            int index = IndexFromPoint(p);
            if (index < 0 || index >= Items.Count)
            {
                m_toolTip?.Hide(this);
                m_currentHoveredLinkIndex = -1;
                return;
            }
            if (index != m_currentHoveredLinkIndex)
            {
                m_currentHoveredLinkIndex = index;
                m_toolTip?.SetToolTip(this, Items[index].ToString());
            }
        }
    }

    public partial class RevitGroupSaveTo
    {
        /// <summary>The data-source folder to save into, until the user picks another (as the export dialog starts at
        /// the model's folder).</summary>
        public void SetSelectedFolderID(string sFolderID)
        {
            if (string.IsNullOrEmpty(sFolderID))
                return;
            m_sSelectedFolderID = sFolderID;
            txtFolder.Text = DS.DocStorage.Instance.GetFolderPath(sFolderID);
        }

        /// <summary>Lets the user pick the data-source folder to save into.</summary>
        private void btnFolder_Click(object sender, EventArgs e)
        {
            string sFolderID = "";
            if (DS.ErrStatus.OK != DS.DocStorage.Instance.SelectFolder(ref sFolderID, null) || string.IsNullOrEmpty(sFolderID))
                return;
            m_sSelectedFolderID = sFolderID;
            txtFolder.Text = DS.DocStorage.Instance.GetFolderPath(sFolderID);
        }
    }

    public partial class RevitLoadFamilyGRP
    {
        /// <summary>Shows the dialog for the document picked in the data source, over the host's main window; whether
        /// the current document is a family.</summary>
        public ErrStatus ShowLoadDialog(DS.DsDocument oDoc, bool bIsCurDocFamily)
        {
            m_oDoc = oDoc;
            m_bIsCurDocFamily = bIsCurDocFamily;
            m_ErrStatus = ErrStatus.Cancel;
            txtFileName.Text = oDoc.AppFilePath;
            ShowDialog(RevitPlugin.Instance.GetAppWindow());
            return m_ErrStatus;
        }
    }

    internal partial class BrowseBtnProcessor
    {
        /// <summary>The export dialog's Browse was pressed: the folder to export to is picked in the data source and
        /// written into the dialog's path box.</summary>
        private void OnBrowseBtnClick(object pSrc, AutomationEventArgs pArgs)
        {
            string sFolderID = "";
            if (DS.ErrStatus.OK != DS.DocStorage.Instance.SelectFolder(ref sFolderID, null) || string.IsNullOrEmpty(sFolderID) || null == m_pTextBox)
                return;
            if (m_pTextBox.TryGetCurrentPattern(ValuePattern.Pattern, out object pattern))
                ((ValuePattern)pattern).SetValue(DS.DocStorage.Instance.GetFolderPath(sFolderID));
        }
    }

    /// <summary>Host WM_COMMAND ids the add-in names.</summary>
    internal static class WindowMessages
    {
        // no file gives its number: 0, which the registry does not register (the ribbon id stays)
        internal const int ID_RELOAD_FAMILYGRP = 0;
    }

    public partial class AttachCadReference
    {
        private unsafe void DestroyCadRefHook() { NativeHooks.Free(m_pCadRefHook); m_pCadRefHook = null; }
        private void FinalizeCadRefHook()
        {
            DestroyCadRefHook();
        }
    }

    public partial class AttachDWFReference
    {
        private unsafe void DestroyDWFRefHook() { NativeHooks.Free(m_pDWFRefAttachHook); m_pDWFRefAttachHook = null; }
        private void FinalizeDWFRefHook()
        {
            DestroyDWFRefHook();
        }
    }

    public partial class PrintFile
    {
        private unsafe void DestroyPrintHook() { NativeHooks.Free(m_pPrintHookHandler); m_pPrintHookHandler = null; }
        private void FinalizePrintHook()
        {
            DestroyPrintHook();
        }
    }
}
