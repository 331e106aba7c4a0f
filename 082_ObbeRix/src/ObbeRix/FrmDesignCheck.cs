using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Windows.Forms;

namespace ObbeRix
{
    // The consistency check's code-behind: the action buttons of a row, by the state of its design map.
    internal partial class FrmDesignCheck
    {
        internal int RowCount { get { return this.dataGridView.RowCount; } }

        /// <summary>
        /// Shows the row's re-run button where the row has a map document and its fix/open button where its state has an
        /// action (refresh a checked-out map, check out an out-of-date one, export a map that has no document); a
        /// button's Tag marks it active.
        /// </summary>
        private void ResetButtons(int rowNum)
        {
            DesignMapTestItem item = ((GridCollumnWithButtons)this.dataGridView.Rows[rowNum].Cells[0]).m_testItem;
            bool canRerun = null != item.m_doc;
            SetButton(this.dataGridView.Rows[rowNum].Cells[1], canRerun ? "refresh.png" : null);
            string action = null;
            switch (item.m_status)
            {
                case DranoTo.KNDesignMapLoadStatus.DOC_CHECKED_OUT:
                case DranoTo.KNDesignMapLoadStatus.DXP_NEWER_FILE_CHECKED_OUT:
                case DranoTo.KNDesignMapLoadStatus.DXP_OLDER_FILE_CHECKED_OUT:
                    action = "readwrit.png";
                    break;
                case DranoTo.KNDesignMapLoadStatus.NeedAttention:
                case DranoTo.KNDesignMapLoadStatus.DOC_OUT_OF_DATE:
                    action = "data_out.png";
                    break;
                case DranoTo.KNDesignMapLoadStatus.MissingFile:
                    action = "wrench.png";
                    break;
            }
            SetButton(this.dataGridView.Rows[rowNum].Cells[2], action);
        }

        private void SetButton(DataGridViewCell cell, string imageKey)
        {
            cell.Tag = imageKey;
            cell.Value = this.m_gridImgList.Images[imageKey ?? "empty.png"];
        }
    }

    /// <summary>A design map (or its document) under the consistency check, and the state the check found.</summary>
    internal class DesignMapTestItem
    {
        public DranoTo.KNDesignMapLoadStatus m_status;
        public DranoTo.KNDocument m_doc;
        public DranoTo.KNDesignMap m_designMap;

        public DesignMapTestItem(DranoTo.KNDesignMapLoadStatus status, DranoTo.KNDocument doc, DranoTo.KNDesignMap designMap)
        {
            m_status = status;
            m_doc = doc;
            m_designMap = designMap;
        }

        /// <summary>The state's text (resource "testKDMStatus" + state), else the state's name.</summary>
        public override string ToString()
        {
            string text = DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatus" + m_status);
            return string.IsNullOrEmpty(text) ? m_status.ToString() : text;
        }

        /// <summary>The row's colour: red where the check failed, yellow where the map needs an action, else white.</summary>
        public Color ToColor()
        {
            switch (m_status)
            {
                case DranoTo.KNDesignMapLoadStatus.FAIL:
                    return Color.MistyRose;
                case DranoTo.KNDesignMapLoadStatus.SUCCESS_BOTH_CHK_IN:
                case DranoTo.KNDesignMapLoadStatus.Valid:
                    return SystemColors.Window;
                default:
                    return Color.LightYellow;
            }
        }
    }

    /// <summary>The name cell of a row of the consistency check, which carries the row's test item.</summary>
    internal class GridCollumnWithButtons : DataGridViewTextBoxCell
    {
        public DesignMapTestItem m_testItem;

        public GridCollumnWithButtons()
        {
        }

        public GridCollumnWithButtons(DesignMapTestItem testItem)
        {
            m_testItem = testItem;
        }

        public override object Clone()
        {
            var clone = (GridCollumnWithButtons)base.Clone();
            clone.m_testItem = m_testItem;
            return clone;
        }
    }

    /// <summary>Runs the consistency check of one row (or of every row) and shows its progress: three steps a row.</summary>
    internal class FrmDesignCheckProgress : Form
    {
        public ProgressBar barProgress = new ProgressBar { Dock = DockStyle.Fill, Step = 1 };
        private readonly FrmDesignCheck m_owner;
        private readonly int m_row;

        public FrmDesignCheckProgress(FrmDesignCheck owner, int row)
        {
            m_owner = owner;
            m_row = row;
            Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("testKDMStatusInProgress");
            ClientSize = new Size(300, 24);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            ShowInTaskbar = false;
            Controls.Add(barProgress);
        }

        /// <summary>Checks the row, or every row (sharing the nodes found out of sync), then closes.</summary>
        public void RunCheck()
        {
            int first = m_row < 0 ? 0 : m_row, last = m_row < 0 ? m_owner.RowCount - 1 : m_row;
            barProgress.Maximum = 3 * (last - first + 1);
            Show(m_owner);
            var checkedNodes = new System.Collections.SortedList();
            for (int row = first; row <= last; ++row)
                m_owner.RunCheckForSingleRow(row, this, false, checkedNodes);
            Close();
        }
    }
}

internal static unsafe partial class Module1
{
    [System.Runtime.InteropServices.DllImport("dmscli", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
    internal static extern System.IntPtr aaApi_GetProductIcon(int iconType);

    /// <summary>Whether the consistency check has taken the product's title for its messages.</summary>
    internal static bool msgBoxTitleTaken;
}

namespace PWUtil
{
    public partial class PWWrapper
    {
        [DllImport("dmscli")]
        private static extern bool aaApi_GetProjectIdsByGUIDs(int count, ref Guid guids, int[] ids);

        /// <summary>The project's address in the DMS (pw:// and its path), or null where the GUID names no project.</summary>
        public static unsafe string GetProjectPWURL(string in_projectGuid)
        {
            Guid guid;
            int[] ids = new int[1];
            if (!Guid.TryParse(in_projectGuid, out guid) || !aaApi_GetProjectIdsByGUIDs(1, ref guid, ids) || Module1.aaApi_SelectProject(ids[0]) != 1)
                return null;
            char* path = Module1.aaApi_GetProjectStringProperty(14, 0);
            return null == path ? null : "pw://" + new string(path).Replace('\\', '/') + "/";
        }
    }
}
