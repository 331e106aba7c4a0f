/*
 * Shows the preview that the session file manager makes for the selected document's local file,
 * centered in a picture box that fills the control. SetSelectedDocument only stores the document,
 * and nothing changes on screen until Refresh runs.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// Shows the preview of the document selected in a view.
    /// </summary>
    [ComVisible(false)]
    public class PreviewPane : UserControl, ISFMPreviewNet
    {
        private PictureBox m_picture;
        private ISFMDocInfo m_docinfo = null;

        public PreviewPane()
        {
            m_picture = new PictureBox();
            m_picture.Dock = DockStyle.Fill;
            m_picture.SizeMode = PictureBoxSizeMode.CenterImage;
            Controls.Add(m_picture);
        }

        public Control getControl()
        {
            return this;
        }

        public void SetSelectedDocument(ISFMDocInfo docinfo)
        {
            m_docinfo = docinfo;
        }

        /// <summary>
        /// The new keyword hides Control.Refresh, so a call through a Control reference runs only
        /// the base repaint and loads no preview.
        /// </summary>
        public new void Refresh()
        {
            System.Drawing.Image old = m_picture.Image;
            m_picture.Image = null;
            if (m_docinfo != null && m_docinfo.getProperty("CHKLOC_PROP_DIRECTORY") != null)
            {
                // For example, "C:\work" and "a.dgn" give "C:\work\a.dgn".
                string sFilename = Path.Combine(m_docinfo.getProperty("CHKLOC_PROP_DIRECTORY") as string, m_docinfo.DocumentFileName);
                m_picture.Image = SFMFactory.getSFMnet().getPreview(sFilename, true, m_picture.ClientSize);
            }
            // The old image is disposed only after the box has stopped showing it.
            if (old != null)
                old.Dispose();
            base.Refresh();
        }
    }
}
