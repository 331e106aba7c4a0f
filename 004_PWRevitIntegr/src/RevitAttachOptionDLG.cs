/*
 * Runs a modal options dialog for linking a DsDocument that is already open. The caller passes the
 * document to the constructor, calls ShowAttachRvtLinkDialog, and then reads the workset choice,
 * the positioning choice and ResultDoc. The radio-button handlers keep m_wsState and m_psState in
 * step with the checked buttons. The Open and Cancel buttons set m_ErrStatus before closing the
 * form. After the dialog returns, any status other than success closes and drops the document.
 */
using System;
using System.Windows.Forms;
using DocumentStorage;

namespace PWRevitIntegr
{
    /// <summary>
    /// Отвечает за отображения и управление диалоговым окном Revit - присоединить связанный документ
    /// </summary>
    public partial class RevitAttachOptionDLG : Form
    {
        #region Fields

        /// <summary>
        /// The constructors set these to ALL and CENTER_TO_CENTER, which match the radio buttons
        /// checked by default, so both are valid even if the user never changes a choice.
        /// </summary>
        private WorkSetState m_wsState;
        private PositioningState m_psState;

        /// <summary>
        /// Only the Open and Cancel handlers set this; until one of them runs it holds the enum's
        /// default value.
        /// </summary>
        private ErrStatus m_ErrStatus;
        private DsDocument m_oDoc;


        #endregion

        #region Events

        private void RevitAttachOptionDLG_Load(Object sender, EventArgs e)
        {
            // With no document there is nothing to attach, so the form closes as soon as it loads.
            if (m_oDoc == null)
            {
                Close();
            }
            else
            {
                btnOpen.Enabled = true;
                txtFileName.Text = m_oDoc.AppFilePath;
                // Clears any selection and puts the caret at position 0.
                txtFileName.Select(0, 0);
            }
        }

        private void btnOpen_Click(Object sender, EventArgs e)
        {
            // ShowAttachRvtLinkDialog keeps the document only when this handler stores
            // PW_ERR_SUCCESS.
            if (m_oDoc != null)
                m_ErrStatus = ErrStatus.PW_ERR_SUCCESS;
            else
                m_ErrStatus = ErrStatus.PW_RVT_EMPTY_PATH;

            Close();
        }

        private void btnCancel_Click(Object sender, EventArgs e)
        {
            m_ErrStatus = ErrStatus.PW_ERR_OPERATION_IS_CANCELED;
            Close();
        }

        private void rbtAll_CheckedChanged(Object sender, EventArgs e)
        {
            ValidateWorkSetRadioBTNState();
        }

        private void rbtSpecify_CheckedChanged(Object sender, EventArgs e)
        {
            ValidateWorkSetRadioBTNState();
        }

        private void rbtAutoCenterToCenter_CheckedChanged(Object sender, EventArgs e)
        {
            ValidatePositioningRadioBTNState();
        }

        private void rbtAutoOriginToOrigin_CheckedChanged(Object sender, EventArgs e)
        {
            ValidatePositioningRadioBTNState();
        }

        private void rbtAutoBySharedCoordinates_CheckedChanged(Object sender, EventArgs e)
        {
            ValidatePositioningRadioBTNState();
        }

        private void rbtManualOrigin_CheckedChanged(Object sender, EventArgs e)
        {
            ValidatePositioningRadioBTNState();
        }

        private void rbtManualBasePoint_CheckedChanged(Object sender, EventArgs e)
        {
            ValidatePositioningRadioBTNState();
        }

        private void rbtManualCenter_CheckedChanged(Object sender, EventArgs e)
        {
            ValidatePositioningRadioBTNState();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Both the button being unchecked and the one being checked call this. The first checked
        /// button wins, and if neither is checked m_wsState keeps its value.
        /// </summary>
        private void ValidateWorkSetRadioBTNState()
        {
            if (rbtAll.Checked)
            {
                m_wsState = WorkSetState.PW_RVT_ATTACH_WORKSET_ALL;
            }
            else if (rbtSpecify.Checked)
            {
                m_wsState = WorkSetState.PW_RVT_ATTACH_WORKSET_SPEC;
            }
        }

        /// <summary>
        /// Uses the same first-checked-wins order for all six buttons. The constructor can disable
        /// the three manual buttons, so the user cannot pick them.
        /// </summary>
        private void ValidatePositioningRadioBTNState()
        {
            if (rbtAutoCenterToCenter.Checked)
            {
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_CENTER_TO_CENTER;
            }
            else if (rbtAutoOriginToOrigin.Checked)
            {
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_ORIGIN_TO_ORIGIN;
            }
            else if (rbtAutoBySharedCoordinates.Checked)
            {
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_SHARED_COORDINATES;
            }
            else if (rbtManualCenter.Checked)
            {
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_MANUAL_CENTER;
            }
            else if (rbtManualBasePoint.Checked)
            {
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_MANUAL_BASE_POINT;
            }
            else if (rbtManualOrigin.Checked)
            {
                m_psState = PositioningState.PW_RVT_ATTACH_POSITIONING_MANUAL_ORIGIN;
            }
        }

        /// <summary>
        /// Получить как связать документы:  весь файл или определенный рабочий набор
        /// </summary>
        /// <returns>WorkSetState</returns>
        public WorkSetState GetWorkSetState()
        {
            return m_wsState;
        }

        /// <summary>
        /// Получить как позиционировать связанные документы
        /// </summary>
        /// <returns>PositioningState</returns>
        public PositioningState GetPositioningState()
        {
            return m_psState;
        }

        /// <summary>
        /// Returns null after a dialog that ended without success.
        /// </summary>
        public DsDocument ResultDoc()
        {
            return m_oDoc;
        }

        public ErrStatus ShowAttachRvtLinkDialog()
        {
            // Without a document the dialog is not shown, and the status field is returned as it
            // stands.
            if (m_oDoc == null)
            {
                return m_ErrStatus;
            }

            ShowDialog(RevitPlugin.Instance.GetAppWindow());

            if (m_ErrStatus != ErrStatus.PW_ERR_SUCCESS)
            {
                if (m_oDoc != null)
                {
                    // After this, a reference the caller kept from the constructor points to a
                    // closed document.
                    m_oDoc.Close();
                    m_oDoc = null;
                }
            }

            return m_ErrStatus;
        }

        #endregion
    }
}
