/*
 * A modal WinForms dialog for one step in a sequence of actions: it shows a diff of "from" and
 * "to" text in a DralaToControl and offers Back, Next and a tab strip for moving between steps.
 * The caller sets up state in this order: SetLegacyObjectType stores the setup string,
 * SetActionAnswer parses it into a question name and choices, and SetNavigation builds the tabs.
 * ExecuteAction or ShowResult then blocks in ShowDialog. Each navigation handler stores the target
 * index in m_next and hides the form, which ends the dialog; the caller then reads GetNext and
 * GetActionAnswer.
 */
using DranoTo;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using static Microsoft.VisualBasic.CompilerServices.Operators;
namespace KNAction
{
    public class KNActionBase : Form, DranoTo.Action
    {
        /// <summary>
        /// The raw setup string, '|'-separated: the first part is the question or display name and
        /// any later parts are choices, e.g. "Q|A|B".
        /// </summary>
        protected string m_setupData;
        protected DranoTo.ActionAnswer m_actionAnswer;
        protected KNLegacyObjectType m_legacyObjectType;
        protected bool m_readOnly;
        /// <summary>
        /// Index of the action the caller should show once the dialog closes, returned through
        /// GetNext.
        /// </summary>
        protected int m_next;
        protected string m_questionName;
        protected ArrayList m_choices;
        protected ArrayList m_actionList;
        /// <summary>
        /// This action's position in m_actionList, found in ShowActionList by matching the display
        /// name; it stays 0 if no tab matches.
        /// </summary>
        private int m_current;
        protected KNDesignMap m_designMap;
        /// <summary>
        /// Shared by every instance and updated on each resize and move, so the last size and
        /// position of any action dialog is kept across steps.
        /// </summary>
        public static Size ActionSize;
        public static Point ActionLocation;
        private IContainer components;
        private Button _cmdNext;

        /// <summary>
        /// The setter detaches cmdNext_Click from the old button before attaching it to the new
        /// one, so a replaced button never keeps a stale handler or gets it twice.
        /// </summary>
        internal virtual Button cmdNext
        {
            get
            {
                return _cmdNext;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = new EventHandler(cmdNext_Click);
                Button tempcmdNext = _cmdNext;
                if (tempcmdNext != null)
                {
                    tempcmdNext.Click -= handler;
                }

                _cmdNext = value;
                tempcmdNext = _cmdNext;
                if (tempcmdNext != null)
                {
                    tempcmdNext.Click += handler;
                }
            }
        }

        private Button _cmdBack;

        internal virtual Button cmdBack
        {
            get
            {
                return _cmdBack;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = new EventHandler(cmdBack_Click);
                Button tempcmdBack = _cmdBack;
                if (tempcmdBack != null)
                {
                    tempcmdBack.Click -= handler;
                }

                _cmdBack = value;
                tempcmdBack = _cmdBack;
                if (tempcmdBack != null)
                {
                    tempcmdBack.Click += handler;
                }
            }
        }

        private Label _Label1;

        internal virtual Label Label1
        {
            get
            {
                return _Label1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label1 = value;
            }
        }

        private Label _Label2;

        internal virtual Label Label2
        {
            get
            {
                return _Label2;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label2 = value;
            }
        }

        private DevComponents.DotNetBar.TabItem _TabItem1;

        internal virtual DevComponents.DotNetBar.TabItem TabItem1
        {
            get
            {
                return _TabItem1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _TabItem1 = value;
            }
        }

        private DevComponents.DotNetBar.TabStrip _tabActions;

        internal virtual DevComponents.DotNetBar.TabStrip tabActions
        {
            get
            {
                return _tabActions;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler handler = new EventHandler(tabActions_Click);
                DevComponents.DotNetBar.TabStrip temptabActions = _tabActions;
                if (temptabActions != null)
                {
                    temptabActions.Click -= handler;
                }

                _tabActions = value;
                temptabActions = _tabActions;
                if (temptabActions != null)
                {
                    temptabActions.Click += handler;
                }
            }
        }

        private DevComponents.DotNetBar.TabItem _TabItem2;

        internal virtual DevComponents.DotNetBar.TabItem TabItem2
        {
            get
            {
                return _TabItem2;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _TabItem2 = value;
            }
        }

        private DralaTo.DralaToControl _DralaToControl1;

        internal virtual DralaTo.DralaToControl DralaToControl1
        {
            get
            {
                return _DralaToControl1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _DralaToControl1 = value;
            }
        }

        /// <summary>
        /// Handlers are wired before InitializeComponent, and the localized strings then overwrite
        /// the designer's fixed button, label and title text.
        /// </summary>
        public KNActionBase() : base()
        {
            Load += KNActionBase_Load;
            Resize += KNActionBase_Resize;
            LocationChanged += KNActionBase_LocationChanged;
            Move += KNActionBase_Move;

            // This call is required by the Windows Form Designer.
            InitializeComponent();

            // Add any initialization after the InitializeComponent() call
            cmdNext.Text = PublicVars.GetLocalizedString("strNext");
            cmdBack.Text = PublicVars.GetLocalizedString("strBack");
            Label1.Text = PublicVars.GetLocalizedString("strFrom");
            Label2.Text = PublicVars.GetLocalizedString("strTo");
            Text = PublicVars.GetLocalizedString("strDlgTitle");
        }

        // Form overrides dispose to clean up the component list.
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            components = new Container();
            var resources = new ResourceManager(typeof(KNActionBase));
            cmdNext = new Button();
            cmdBack = new Button();
            Label1 = new Label();
            Label2 = new Label();
            TabItem1 = new DevComponents.DotNetBar.TabItem(components);
            tabActions = new DevComponents.DotNetBar.TabStrip();
            TabItem2 = new DevComponents.DotNetBar.TabItem(components);
            DralaToControl1 = new DralaTo.DralaToControl();
            SuspendLayout();
            // 
            // cmdNext
            // 
            cmdNext.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            cmdNext.FlatStyle = FlatStyle.System;
            cmdNext.Location = new Point(418, 466);
            cmdNext.Name = "cmdNext";
            cmdNext.Size = new Size(70, 20);
            cmdNext.TabIndex = 1;
            cmdNext.Text = "Next>>";
            // 
            // cmdBack
            // 
            cmdBack.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            cmdBack.FlatStyle = FlatStyle.System;
            cmdBack.Location = new Point(336, 466);
            cmdBack.Name = "cmdBack";
            cmdBack.Size = new Size(70, 20);
            cmdBack.TabIndex = 2;
            cmdBack.Text = "<<Back";
            // 
            // Label1
            // 
            Label1.Location = new Point(72, 60);
            Label1.Name = "Label1";
            Label1.Size = new Size(48, 16);
            Label1.TabIndex = 3;
            Label1.Text = "From:";
            // 
            // Label2
            // 
            Label2.Location = new Point(256, 64);
            Label2.Name = "Label2";
            Label2.Size = new Size(64, 16);
            Label2.TabIndex = 5;
            Label2.Text = "To";
            // 
            // TabItem1
            // 
            TabItem1.Name = "TabItem1";
            TabItem1.Text = "TabItem1";
            // 
            // tabActions
            // 
            tabActions.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            tabActions.AutoHideSystemBox = true;
            tabActions.CanReorderTabs = false;
            tabActions.CloseButtonVisible = false;
            tabActions.ColorScheme.TabBackground = Color.FromArgb(241, 239, 226);
            tabActions.ColorScheme.TabItemBackground = Color.FromArgb(241, 239, 226);
            tabActions.DisplaySelectedTextOnly = true;
            tabActions.Location = new Point(0, 108);
            tabActions.Name = "tabActions";
            tabActions.SelectedTab = TabItem2;
            tabActions.SelectedTabFont = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold);
            tabActions.Size = new Size(502, 28);
            tabActions.Style = DevComponents.DotNetBar.eTabStripStyle.Office2007Dock;
            tabActions.TabAlignment = DevComponents.DotNetBar.eTabStripAlignment.Left;
            tabActions.TabIndex = 10;
            tabActions.TabLayoutType = DevComponents.DotNetBar.eTabLayoutType.FixedWithNavigationBox;
            tabActions.Tabs.Add(TabItem2);
            tabActions.TabScrollAutoRepeat = true;
            tabActions.Text = "TabStrip1";
            // 
            // TabItem2
            // 
            TabItem2.Name = "TabItem2";
            TabItem2.Text = "TabItem2";
            // 
            // DralaToControl1
            // 
            DralaToControl1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            DralaToControl1.BackColor = SystemColors.Control;
            DralaToControl1.BorderSpace = 0;
            DralaToControl1.ControlSpace = 0;
            DralaToControl1.FileTypeSelect = DralaTo.DralaToControl.fileType.Ini;
            DralaToControl1.FromText = "\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n";
            DralaToControl1.FromVisible = true;
            DralaToControl1.HighlightColor = Color.Yellow;
            DralaToControl1.IniSections = "Parameters";
            DralaToControl1.Location = new Point(8, 8);
            DralaToControl1.Name = "DralaToControl1";
            DralaToControl1.ScrollSync = true;
            DralaToControl1.Size = new Size(484, 102);
            DralaToControl1.TabIndex = 13;
            DralaToControl1.ToText = "\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n\r\n";
            DralaToControl1.ToVisible = false;
            // 
            // KNActionBase
            // 
            AutoScaleBaseSize = new Size(5, 13);
            BackColor = Color.FromArgb(241, 239, 226);
            ClientSize = new Size(502, 496);
            ControlBox = false;
            Controls.Add(tabActions);
            Controls.Add(cmdBack);
            Controls.Add(cmdNext);
            Controls.Add(DralaToControl1);
            Controls.Add(Label2);
            Controls.Add(Label1);
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "KNActionBase";
            StartPosition = FormStartPosition.CenterParent;
            Text = "ProjectWise Dependency Service Event Manager";
            ResumeLayout(false);
        }

        /// <summary>
        /// Runs in editable mode: it loads both texts into the diff control, computes the diff,
        /// lets overrides fill the UI, then blocks until a navigation handler hides the form.
        /// </summary>
        public ActionAnswer ExecuteAction(KNDesignMap designMap, string in_from, string in_to)
        {
            m_readOnly = false;
            // Collapsing CRLF to LF and then expanding every LF gives uniform CRLF endings, e.g.
            // "a\nb\r\nc" becomes "a\r\nb\r\nc"; a lone CR is left as it is.
            in_from = in_from.Replace("\r\n", "\n");
            in_from = in_from.Replace("\n", "\r\n");
            in_to = in_to.Replace("\r\n", "\n");
            in_to = in_to.Replace("\n", "\r\n");
            DralaToControl1.FromText = in_from;
            DralaToControl1.ToText = in_to;
            DralaToControl1.Diff();
            m_designMap = designMap;
            DisplayActionAnswer();
            ShowDialog();
            return default;
        }

        public void Finish()
        {
            Close();
        }

        /// <summary>
        /// Returns the stored answer with LegacyObjectTypeID set from the current object type, so
        /// SetLegacyObjectType must have been called first.
        /// </summary>
        public ActionAnswer GetActionAnswer()
        {
            ActionAnswer answer = m_actionAnswer;
            answer.LegacyObjectTypeID = m_legacyObjectType.ID;
            return answer;
        }

        /// <summary>
        /// Gives the tab label for this action, e.g. "Q|A|B" yields "Q"; ShowActionList compares it
        /// with each tab name to find the current step.
        /// </summary>
        public string GetDisplayName()
        {
            string displayName;
            // VB string comparison treats null and "" as equal, so either one takes the "(No setup
            // data)" branch.
            if (Operators.CompareString(m_setupData, "", false) == 0)
            {
                displayName = m_legacyObjectType.Name + "(No setup data)";
            }
            else
            {
                displayName = Strings.Split(m_setupData, "|")[0];
            }

            return displayName;
        }

        public KNLegacyObjectType GetLegacyObjectType()
        {
            return m_legacyObjectType;
        }

        /// <summary>
        /// The checked conversion throws OverflowException if m_next is outside the range of short.
        /// </summary>
        public short GetNext()
        {
            return checked((short)m_next);
        }

        /// <summary>
        /// Needs m_setupData from SetLegacyObjectType; it sets m_questionName, which ShowActionList
        /// needs before it will build tabs. For "Q|A|B", the question is "Q" and the choices are
        /// ["A", "B"].
        /// </summary>
        public void SetActionAnswer(ActionAnswer actionAns)
        {
            m_actionAnswer = actionAns;
            m_choices = new ArrayList();
            int i;
            string[] parts = Strings.Split(m_setupData, "|");
            if (Information.UBound(parts, 1) >= 0)
            {
                m_questionName = parts[0];
                var loopTo = Information.UBound(parts, 1);
                for (i = 1; i <= loopTo; i++)
                    m_choices.Add(parts[i]);
            }
        }

        /// <summary>
        /// Empty here; overrides run just before ShowDialog to show m_actionAnswer in the form.
        /// </summary>
        public virtual void DisplayActionAnswer()
        {
        }

        public void SetLegacyObjectType(KNLegacyObjectType in_legacyObject, string in_setupData)
        {
            m_legacyObjectType = in_legacyObject;
            m_setupData = in_setupData;
        }

        /// <summary>
        /// Copies the names into a new list, so a repeated call replaces the previous navigation,
        /// then rebuilds the tabs at once.
        /// </summary>
        public void SetNavigation(string[] actionNameList)
        {
            int i;
            m_actionList = new ArrayList();
            var loopTo = Information.UBound(actionNameList, 1);
            for (i = 0; i <= loopTo; i++)
                m_actionList.Add(actionNameList[i]);
            ShowActionList();
        }

        public void ShowActionList()
        {
            // Uses a non-short-circuit Or, so m_actionList is read even when m_questionName is
            // null.
            if (m_questionName is null | m_actionList.Count == 0)
                return;
            tabActions.Tabs.Clear();
            int i;
            var loopTo = checked(m_actionList.Count - 1);
            for (i = 0; i <= loopTo; i++)
            {
                var newTab = new DevComponents.DotNetBar.TabItem();
                newTab.Text = Conversions.ToString(m_actionList[i]);
                tabActions.Tabs.Add(newTab);
                // Loose VB object comparison of the display name with the tab name; only a
                // matching tab becomes selected and sets m_current.
                if (ConditionalCompareObjectEqual(GetDisplayName(), m_actionList[i], false))
                {
                    m_current = i;
                    tabActions.SelectedTab = newTab;
                }
            }

            tabActions.DisplaySelectedTextOnly = false;
            tabActions.TabLayoutType = DevComponents.DotNetBar.eTabLayoutType.FixedWithNavigationBox;
            #region "Bug fix for scrolling"
            // Changing the width and restoring it forces the tab strip to lay out its tabs again,
            // so the DisplayRectangle values read below are current.
            tabActions.Width = checked(tabActions.Width + 1);
            tabActions.Width = checked(tabActions.Width - 1);
            // Scrolls so that the tab before the current one is at the left edge, e.g. with
            // m_current 3 the offset is the X of tab 2; the first tab uses offset 0.
            if (m_current < 1)
            {
                tabActions.ScrollOffset = 0;
            }
            else
            {
                tabActions.ScrollOffset = tabActions.Tabs[checked(m_current - 1)].DisplayRectangle.X;
            }

            #endregion
            tabActions.Refresh();
            // Back is disabled only on the first step, matching the m_current > 0 check in
            // cmdBack_Click.
            if (m_current > 0)
            {
                cmdBack.Enabled = true;
            }
            else
            {
                cmdBack.Enabled = false;
            }

            cmdNext.Enabled = true;
        }

        /// <summary>
        /// Same flow as ExecuteAction but sets read-only mode, so the Next and tab handlers skip
        /// CollectAnswer and leave the stored answer unchanged.
        /// </summary>
        public void ShowResult(string in_from, string in_to)
        {
            m_readOnly = true;
            in_from = in_from.Replace("\r\n", "\n");
            in_from = in_from.Replace("\n", "\r\n");
            in_to = in_to.Replace("\r\n", "\n");
            in_to = in_to.Replace("\n", "\r\n");
            DralaToControl1.FromText = in_from;
            DralaToControl1.ToText = in_to;
            DralaToControl1.Diff();
            DisplayActionAnswer();
            ShowDialog();
        }

        private void KNActionBase_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Advances one step; on the last tab m_next becomes equal to m_actionList.Count, one past
        /// the final index, and the caller must handle that.
        /// </summary>
        private void cmdNext_Click(object sender, EventArgs e)
        {
            if (m_current <= m_actionList.Count)
            {
                if (m_readOnly == false)
                    CollectAnswer();
                // Hiding the modal form ends ShowDialog, returning control to the caller that
                // started the dialog.
                Visible = false;
                m_next = checked(m_current + 1);
            }
        }

        /// <summary>
        /// Empty here; overrides read the form's controls back into the answer before the dialog is
        /// hidden.
        /// </summary>
        public virtual void CollectAnswer()
        {
        }

        /// <summary>
        /// Steps back one action, collecting the answer first, and does nothing on the first step.
        /// </summary>
        private void cmdBack_Click(object sender, EventArgs e)
        {
            if (m_current > 0)
            {
                CollectAnswer();
                Visible = false;
                m_next = checked(m_current - 1);
            }
        }

        private void tabActions_Click(object sender, EventArgs e)
        {
            // Jumps straight to the clicked tab's index; clicking the current tab changes nothing
            // and keeps the dialog open.
            int selected = tabActions.Tabs.IndexOf(tabActions.SelectedTab);
            if (selected != m_current)
            {
                if (m_readOnly == false)
                    CollectAnswer();
                m_next = selected;
                Visible = false;
            }
        }

        private void KNActionBase_Resize(object sender, EventArgs e)
        {
            // Stores into the static ActionSize, so the size of whichever dialog was resized last
            // is shared by all instances.
            ActionSize = Size;
        }

        private void KNActionBase_LocationChanged(object sender, EventArgs e)
        {
            ActionLocation = Location;
        }

        private void KNActionBase_Move(object sender, EventArgs e)
        {
        }
    }
}
