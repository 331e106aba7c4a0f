using System;
using System.Collections;
using System.Windows.Forms;

using DranoTo;

namespace ObbeRix
{
    /// <summary>
    /// Picks which documents of a template map are copied into the target project when the template is added to a map
    /// (missing form of the designer pane's AddTemplate): the documents that the template's blocks link to, all
    /// checked at first.
    /// </summary>
    internal class FrmSelectPWDocumentsToCopy : Form
    {
        public KNSystem m_system;
        public ArrayList m_selectedDocuments = new ArrayList();

        private readonly KNProject m_targetProject;
        private readonly CheckedListBox m_documentList = new CheckedListBox();

        public FrmSelectPWDocumentsToCopy(KNProject targetProject)
        {
            m_targetProject = targetProject;
            Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtSelectDocumentsToCopy");
            m_documentList.Dock = DockStyle.Fill;
            m_documentList.CheckOnClick = true;
            Button ok = new Button();
            ok.Text = "OK";
            ok.DialogResult = DialogResult.OK;
            ok.Dock = DockStyle.Bottom;
            ok.Click += new EventHandler(OnOk);
            Button cancel = new Button();
            cancel.Text = DMPWClient.LocalizedResourceManager().GetLocalizedString("txtCancel");
            cancel.DialogResult = DialogResult.Cancel;
            cancel.Dock = DockStyle.Bottom;
            Controls.Add(m_documentList);
            Controls.Add(ok);
            Controls.Add(cancel);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>Lists the documents the template's blocks link to; false when there are none to copy.</summary>
        public bool SetDesignMap(KNDesignMap templateMap, bool checkedOnly)
        {
            m_documentList.Items.Clear();
            SortedList seen = new SortedList();
            ArrayList listed = new ArrayList();
            for (int i = 0; null != templateMap && i < templateMap.Nodes.Count; ++i)
            {
                KNNode node = templateMap.Nodes[i].KNNode;
                KNDocument doc = (null != node && null != node.LegacyObject) ? node.LegacyObject.Document : null;
                if (null != doc && null != doc.ID && !seen.ContainsKey(doc.ID))
                {
                    seen.Add(doc.ID, doc);
                    listed.Add(doc);
                    m_documentList.Items.Add(doc.DisplayName ?? doc.Name, !checkedOnly);
                }
            }
            m_documentList.Tag = listed;
            return 0 < seen.Count;
        }

        public KNProject GetTargetProject()
        {
            return m_targetProject;
        }

        private void OnOk(object sender, EventArgs e)
        {
            m_selectedDocuments = new ArrayList();
            ArrayList docs = (ArrayList)m_documentList.Tag;
            foreach (int index in m_documentList.CheckedIndices)
                m_selectedDocuments.Add(docs[index]);
        }
    }
}
