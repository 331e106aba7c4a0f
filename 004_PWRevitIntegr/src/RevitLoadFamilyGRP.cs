/*
 * Modal dialog that lets the caller read three checkbox choices, a family flag and the held
 * document after it closes. Open reports success only when a document is held, and Cancel also
 * closes that document.
 */
using System;
using System.Windows.Forms;
using DocumentStorage;

namespace PWRevitIntegr
{
	/// <summary>
	/// Ответственный за отображение и управление диалогового окна Revit - открыть документ
	/// </summary>
	public partial class RevitLoadFamilyGRP : Form
	{
		#region Fields
		private ErrStatus m_ErrStatus;
		private DsDocument m_oDoc;
		private Boolean m_bIsCurDocFamily;

		#endregion

		#region Button Events

		private void btnOpen_Click(Object sender, EventArgs e)
		{
			if (!(m_oDoc != null))
				m_ErrStatus = ErrStatus.PW_RVT_EMPTY_PATH;
			else
				m_ErrStatus = ErrStatus.PW_ERR_SUCCESS;
			Close();
		}

		private void btnCancel_Click(Object sender, EventArgs e)
		{
			// The field is not cleared here, so ResultDoc still returns the now closed document.
			if (m_oDoc != null)
				m_oDoc.Close();
			m_ErrStatus = ErrStatus.PW_ERR_OPERATION_IS_CANCELED;
			Close();
		}

		#endregion

		#region Methods

		public Boolean IsIncludeAttachedDetails()
		{
			return chbInclAttDetails.Checked;
		}

		public Boolean IsIncludeLevels()
		{
			return chbInclLevels.Checked;
		}

		public Boolean IsIncludeGrids()
		{
			return chbInclGrids.Checked;
		}

		public Boolean IsCurDocFamily()
		{
			return m_bIsCurDocFamily;
		}

		public DsDocument ResultDoc()
		{
			return m_oDoc;
		}

		#endregion

	}

}
