/*
 * Builds a two-column grid with one label and one text box per setup field, and turns the typed
 * texts into an answer. DisplayActionAnswer rebuilds the grid from m_choices and fills each box
 * from the stored name/value table. CollectAnswer reads the boxes that DisplayActionAnswer
 * created, so the display has to run first.
 */
using System.Drawing;
using System.Windows.Forms;
using DranoTo;

namespace KNAction
{
    /// <summary>
    /// Engineering change order form: the setup data "form name|field1|field2|..." gives one text box
    /// per field below the change; each field's text is answered under its name, and the answer is
    /// the texts joined by '|'.
    /// </summary>
    public class KNECOSample : KNActionBase
    {
        /// <summary>
        /// Label and box are added in pairs, so each field fills one row. Labels take 35% of the
        /// width and boxes take 65%.
        /// </summary>
        readonly TableLayoutPanel m_fields = new TableLayoutPanel();

        public KNECOSample()
        {
            m_fields.SetBounds(8, 144, 484, 314);
            m_fields.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            m_fields.ColumnCount = 2;
            m_fields.AutoScroll = true;
            m_fields.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 35));
            m_fields.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 65));
            Controls.Add(m_fields);
        }

        public override void DisplayActionAnswer()
        {
            // Clearing first keeps a repeated display from stacking a second set of rows.
            m_fields.Controls.Clear();
            // With no fields the grid stays empty, and a later CollectAnswer stores an empty
            // answer.
            if (m_choices == null) return;
            System.Collections.Hashtable values = m_actionAnswer == null ? null : m_actionAnswer.GetNameValues();
            foreach (object field in m_choices)
            {
                Label label = new Label();
                label.Text = (string)field;
                label.AutoSize = true;
                TextBox box = new TextBox();
                box.Name = (string)field;
                box.Dock = DockStyle.Fill;
                box.ReadOnly = m_readOnly;
                // A field with no stored value, or a value that is not a string, leaves its box
                // empty.
                if (values != null && values[field] is string) box.Text = (string)values[field];
                m_fields.Controls.Add(label);
                m_fields.Controls.Add(box);
            }
        }

        public override void CollectAnswer()
        {
            if (m_actionAnswer == null) m_actionAnswer = new ActionAnswer();
            System.Collections.Generic.List<string> texts = new System.Collections.Generic.List<string>();
            // Controls come back in the order they were added, so the texts follow the field
            // order. Fields A and B holding "x" and "" give the answer "x|".
            foreach (Control control in m_fields.Controls)
            {
                TextBox box = control as TextBox;
                if (box == null) continue;
                m_actionAnswer.AddQuestionAnswer(box.Name, box.Text);
                texts.Add(box.Text);
            }
            m_actionAnswer.Answer = string.Join("|", texts);
        }
    }
}
