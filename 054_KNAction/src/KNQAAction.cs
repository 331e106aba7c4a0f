using System.Drawing;
using System.Windows.Forms;
using DranoTo;

namespace KNAction
{
    /// <summary>
    /// Question-and-answer action: the setup data "question|choice1|choice2|..." is asked below the
    /// change, one radio button per choice; the chosen text becomes the answer.
    /// </summary>
    public class KNQAAction : KNActionBase
    {
        readonly Label m_question = new Label();
        readonly FlowLayoutPanel m_choicePanel = new FlowLayoutPanel();

        public KNQAAction()
        {
            m_question.SetBounds(8, 144, 484, 20);
            m_question.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            m_choicePanel.SetBounds(8, 168, 484, 290);
            m_choicePanel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            m_choicePanel.FlowDirection = FlowDirection.TopDown;
            m_choicePanel.AutoScroll = true;
            Controls.Add(m_question);
            Controls.Add(m_choicePanel);
        }

        /// <summary>Shows the question with the stored answer checked; read-only when showing a result.</summary>
        public override void DisplayActionAnswer()
        {
            m_question.Text = m_questionName;
            m_choicePanel.Controls.Clear();
            if (m_choices == null) return;
            foreach (object choice in m_choices)
            {
                RadioButton button = new RadioButton();
                button.AutoSize = true;
                button.Text = (string)choice;
                button.Checked = m_actionAnswer != null && m_actionAnswer.Answer == button.Text;
                button.Enabled = !m_readOnly;
                m_choicePanel.Controls.Add(button);
            }
        }

        /// <summary>Stores the checked choice as the answer (also under the question's name).</summary>
        public override void CollectAnswer()
        {
            if (m_actionAnswer == null) m_actionAnswer = new ActionAnswer();
            foreach (Control control in m_choicePanel.Controls)
            {
                RadioButton button = control as RadioButton;
                if (button == null || !button.Checked) continue;
                m_actionAnswer.Answer = button.Text;
                m_actionAnswer.AddQuestionAnswer(m_questionName, button.Text);
            }
        }
    }
}
