using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DmxImportExport
{
	public class WizardGenericPage : System.Windows.Forms.UserControl
	{
        protected WizardForm m_wizardForm;
        protected bool m_visited;
		private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Allows the default constructor to be called within the Class Designer.
        /// </summary>
        public WizardGenericPage()
        {
            m_wizardForm = null;

            //required for Class Designer
            InitializeComponent();
        }
        /// <summary>
        /// Class constructor.
        /// </summary> 
        public WizardGenericPage(WizardForm wizardForm)
		{
            // Reference to wizard form so that the page can get information from
            // the form and also so that it can control the form, i.e., OnOK, moveNext, etc.
            m_wizardForm = wizardForm;

            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
		}

        /// <summary>
        /// Move to the next page.
        /// </summary> 
        /// <returns>
        /// If this logic knows how to move to the next page, the function returns true;
        /// otherwise return false.  The default is to just return true.
        /// </returns>
        public virtual bool MoveNext()
        {
            return true;
        }

        /// <summary>
        /// Move to the previous page.
        /// </summary> 
        /// <returns>
        /// If this logic knows how to move to the previous page, the function returns true;
        /// otherwise return false.  The default is to just return true.
        /// </returns>
        public virtual bool MoveBack()
        {
            return true;
        }

        /// <summary>
        /// Called when the page is being shown
        /// </summary>
         public virtual void OnShow()
        {
        }

        /// <summary>
        /// Called when new data arrives for a child message
        /// </summary>
        public virtual void OnData(IntPtr wParam, IntPtr lParam)
        {
        }
        /// <summary>
        /// Called when the operation done message is received
        /// </summary>
        public virtual void OnDone()
        {
        }

        /// <summary>
        /// Called when the operation starts 
        /// </summary>
        public virtual void OnOperationStart()
        {
        }

        /// <summary>
        /// Called when new status text is available
        /// </summary>
        public virtual void OnStatusMsg()
        {
        }

        /// <summary>
        /// Called when the operation is asked to abort
        /// </summary>
        public virtual void OnAbort()
        {
            this.m_wizardForm.Close();
        }


        public virtual void OnError(string errorMsg)
        {
            MessageBox.Show(errorMsg, this.m_wizardForm.WizardTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
            OnAbort();
        }
        public virtual void OnError(int errorCode)
        {
            string key = string.Format("Err_{0}", errorCode);
            OnError(this.m_wizardForm.LocalizedResourceManager.GetLocalizedString(key));
        }

        /// <summary>
        /// Called when the cancel button is clicked
        /// </summary>
        public virtual bool OnCancelClick()
        {
            return true;
        }
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.SuspendLayout();
            // 
            // WizardGenericPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "WizardGenericPage";
            this.Size = new System.Drawing.Size(450, 500);
            this.ResumeLayout(false);
		}
		#endregion
    }
}
