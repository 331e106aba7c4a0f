/*
 * Hosts the filter panel for a design map view: name, application, depth, relation and block
 * filters. These do not hide or select blocks themselves but raise HideBlocks, ShowBlocks,
 * SelectBlocks, DepthChanged and RelationFilterChanged for the owner to act on. The owner reports
 * state back through SetHiddenNodes and SetHighlightedNodes, which recolor the block trees, resync
 * check boxes and recompute which buttons are enabled. Initialize must run before the filters are
 * used: it fills the ID list, builds the relation tree, the flat block list and the
 * circular-reference tree, and reads the stored depth from the registry. The relation filter keeps
 * two key sets, the checked one and the last applied one, and compares them to decide whether
 * Apply is enabled and whether circular relations must be reloaded.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DranoTo;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Text.RegularExpressions;

namespace DmWpfControls
{
    // Update docs if display modes or depth parm change.
    public partial class BlockFilterTabControl : UserControl
    {
        /// <summary>
        /// Codes of the two relation direction roots; combined with the block kind names below they
        /// form keys such as REFTO\Master.
        /// </summary>
        const string _REFTO = "REFTO";
        const string _REFBY = "REFBY";

        /// <summary>
        /// Codes of the Model and C3dProject relation roots, also used as keys into
        /// m_constAndImageCodes.
        /// </summary>
        const string _MODEL = "Model";
        const string _C3DPROJECT = "C3dProject";

        /// <summary>
        /// Block kinds combined with the direction codes; tree items are built only for Master,
        /// LinkSet and Set, while _KDM appears in the public keys and the image code map.
        /// </summary>
        const string _MASTER = "Master";
        const string _LINKSET = "LinkSet";
        const string _SET = "Set";
        const string _KDM = "DesignMap";

        /// <summary>
        /// Keys are IDs of hidden blocks as last reported through SetHiddenNodes; only the keys are
        /// read.
        /// </summary>
        private SortedList m_hiddenNodes;
        /// <summary>
        /// IDs of the design map's nodes taken at Initialize; used as the full list for hide-all
        /// and as the set that invert and show-highlighted work over. SetDesignMap does not rebuild
        /// it.
        /// </summary>
        private ArrayList m_allIDsList;
        private KNDesignMap m_designMap;
        private int m_kdmFilerInfoDepth;
        private KNSystem m_system;
        private KNNodeTypes m_nodeTypes;
        /// <summary>
        /// Snapshot of m_selectedRelations taken when the tree is loaded or relations are applied;
        /// RelationEnabled answers from this, not from the live check state.
        /// </summary>
        private SortedList m_lastAppliedRelation;
        /// <summary>
        /// Public names of the currently checked relation items, stored as keys with null values.
        /// </summary>
        private SortedList m_selectedRelations;
        /// <summary>
        /// The checked relation items themselves, kept alongside their names.
        /// </summary>
        private ArrayList m_selectedRealtionsNodes;
        /// <summary>
        /// IDs sent as the current selection from the block and circular trees; reset on a plain
        /// click, toggled with Ctrl, rebuilt as a range with Shift.
        /// </summary>
        private ArrayList m_selectedBlockFilterNodes;
        private ArrayList m_kdmFilerInfoKDMs;
        /// <summary>
        /// Highlighted block IDs mapped to SelectionItem values, cloned from SetHighlightedNodes;
        /// HighlightBlockFilterBlockNodes casts each non-null value to SelectionItem.
        /// </summary>
        private SortedList m_highlightedNodes;
        private string m_selectedBlockFilterNodeID;
        private KNProject m_project;
        /// <summary>
        /// Anchor for Shift range selection; set to the clicked item after every selection.
        /// </summary>
        private CheckBoxTreeItem m_prevBlockFilterItemSelected;
        
        /// <summary>
        /// Keys for RelationEnabled, identical to the public names that AddRelTreeSubNodes gives
        /// the direction sub-items, e.g. REFTO_MASTER is REFTO\Master.
        /// </summary>
        public const string REFTO_MASTER = _REFTO + "\\" + _MASTER;
        public const string REFTO_LINKSET = _REFTO + "\\" + _LINKSET;
        public const string REFTO_SET = _REFTO + "\\" + _SET;
        public const string REFTO_KDM = _REFTO + "\\" + _KDM;
        public const string REFBY_MASTER = _REFBY + "\\" + _MASTER;
        public const string REFBY_LINKSET = _REFBY + "\\" + _LINKSET;
        public const string REFBY_SET = _REFBY + "\\" + _SET;
        public const string REFBY_KDM = _REFBY + "\\" + _KDM;

        private bool m_initialized = false;
        /// <summary>
        /// Depth typed or stepped in the depth box; 0 means no limit, see Depth.
        /// </summary>
        private int m_depthCount = 0;
        public string MODEL_REL = _MODEL;
        public string C3DPROJECT_REL = _C3DPROJECT;

        /// <summary>
        /// Maps relation constants to node-type codes passed to m_nodeTypes.GetNodeType, which
        /// supplies each relation item's picture.
        /// </summary>
        private System.Collections.Generic.IDictionary<string, string> m_constAndImageCodes;

        private KNClient m_client;
        private ApplicationLinkers m_applicationLinkers;
        private DisplayMode m_displayMode;

        /// <summary>
        /// Selects which filter groups the control offers; set through SetDisplayMode.
        /// </summary>
        public enum DisplayMode
        {
            DependencyView = 0, // Dependency View and Attachments View
            DesignMap = 1,  // the Design Map
            DesignNavigator = 2,// the design navigator
            ReportCenter = 3,   // the add-ins' navigator (105)
        }

        /// <summary>
        /// Constructor
        /// </summary>
		public BlockFilterTabControl()
        {
            InitializeComponent();

            NameFilter_TextBox.Text = string.Empty;


            m_selectedBlockFilterNodeID = string.Empty;

            m_lastAppliedRelation = new SortedList();
            m_hiddenNodes = new SortedList();
            m_selectedRelations = new SortedList();
            m_highlightedNodes = new SortedList();

            m_selectedRealtionsNodes = new ArrayList();
            m_selectedBlockFilterNodes = new ArrayList();
            m_displayMode = DisplayMode.DependencyView;
            m_kdmFilerInfoDepth = 0;

            // const var and display code
            m_constAndImageCodes = new System.Collections.Generic.Dictionary<string, string>();
            // C3dProject reuses Master's code, so both show the same picture; the direction codes
            // map to their own names and LoadRelations gives those roots arrow images instead.
            m_constAndImageCodes.Add(_MASTER, "100");
            m_constAndImageCodes.Add(_LINKSET, "101");
            m_constAndImageCodes.Add(_SET, "102");
            m_constAndImageCodes.Add(_KDM, "103");
            m_constAndImageCodes.Add(_MODEL, "104");
            m_constAndImageCodes.Add(_C3DPROJECT, "100");
            m_constAndImageCodes.Add(_REFTO, _REFTO);
            m_constAndImageCodes.Add(_REFBY, _REFBY);


            // Name-filter Show and Hide stay disabled until text is typed after Initialize,
            // because NameFilter_TextBox_TextChanged ignores changes before m_initialized is set.
            NameFilter_ShowButton.IsEnabled = false;
            NameFilter_HideButton.IsEnabled = false;

            // Handlers are attached at the tree with AddHandler, so check and uncheck events
            // routed from nested sub-items reach them, with e.Source being the item that changed.
            Relations_TreeView.AddHandler(CheckBoxTreeItem.CheckEvent, new RoutedEventHandler(Relations_TreeView_CheckedEvent));
            Relations_TreeView.AddHandler(CheckBoxTreeItem.UnCheckEvent, new RoutedEventHandler(Relations_TreeView_UnCheckedEvent));

            // Every text change, including those from the step buttons and the registry load, goes
            // through this handler and is written back to the registry.
            DepthFilter_NumericUpDown.TextChanged += DepthFilter_NumericUpDownOnTextChanged;
        }

        /// <summary>
        /// Initialize the control
        /// </summary>
        /// <param name="kndesignMap"></param>
        /// <param name="kn_system"></param>
        public void Initialize(KNDesignMap kndesignMap, KNSystem kn_system)
        {
            m_designMap = kndesignMap;
            m_system = kn_system;
            // kn_system must be non-null, since its node types are read before the null check
            // below.
            m_nodeTypes = m_system.GetNodeTypes();
            m_allIDsList = new ArrayList();

			if(m_designMap!=null && m_system!=null)
			{
				// fills the list
				foreach(KNDesignMapNode node in m_designMap.Nodes)
				{
					m_allIDsList.Add(node.ID);
				}

				m_client = kn_system.GetClient();

				// LoadRelations runs before LoadCircularRelations because it sets
				// m_lastAppliedRelation, which CircularNeedsReload compares against the checked
				// relations.
				LoadRelations();
				InitializeBlockFilter();
            
				LoadCircularRelations();
			}

            // Loading the depth sets the text box, which fires the TextChanged handler and so
            // updates m_depthCount; m_initialized is set last so the name-filter text handler
            // stays inert until everything is built.
            DepthFilter_LoadInitValue();
            EnableButtons();
            m_initialized = true;
        }

        /// <summary>
        /// Accepts only non-negative integers; any other text leaves m_depthCount unchanged, yet
        /// the current value is still stored. E.g. typing x after 3 keeps 3 and writes 3 to the
        /// registry.
        /// </summary>
        void DepthFilter_NumericUpDownOnTextChanged(object sender, TextChangedEventArgs e)
        {
            int depth;
            if (int.TryParse(DepthFilter_NumericUpDown.Text, out depth) && depth >= 0)
            {
                m_depthCount = depth;
            }
            DepthFilter_StoreDepth();
        }

		/// <summary>
		/// The control raises these events instead of changing the view itself, and the owner
		/// applies the hide, show, select, depth and relation changes.
		/// </summary>
		public delegate void HideBlocksEventHandler(object sender, HideBlocksEventArgs e);
		public delegate void ShowBlocksEventHandler(object sender, ShowBlocksEventArgs e);
        public delegate void SelectBlocksEventHandler(object sender, SelectBlocksEventArgs e);
        public delegate void DepthChangedEventHandler(object sender, EventArgs e);
        public delegate void RelationFilterChangedEventHandler(object sender, EventArgs e);
		public event HideBlocksEventHandler HideBlocks;
		public event ShowBlocksEventHandler ShowBlocks;
        public event SelectBlocksEventHandler SelectBlocks;
        public event DepthChangedEventHandler DepthChanged;
        public event RelationFilterChangedEventHandler RelationFilterChanged;

        private void Relations_TreeView_CheckedEvent(object sender, RoutedEventArgs e)
        {
            if (e.Source != null)
            {
                m_selectedRealtionsNodes.Add(e.Source as CheckBoxTreeItem);
                // The key guard keeps a public name from being added twice when an item with the
                // same name is checked.
                if (!m_selectedRelations.ContainsKey((e.Source as CheckBoxTreeItem).m_publicName))
                {
                    m_selectedRelations.Add((e.Source as CheckBoxTreeItem).m_publicName, null);
                }
                // Apply is enabled and its image fully opaque only while the checked set differs
                // from the last applied one; checking back to the applied state disables it again.
                bool bChanged = TheRelationFilterHasChanges();
                // This next line is needed when new relations is checked.
                ApllyRelationsFilterBtn.IsEnabled = bChanged;
                applyRelationFilterImg.Opacity = bChanged ? 1.0 : 0.5;
            }
        }


        private void Relations_TreeView_UnCheckedEvent(object sender, RoutedEventArgs e)
        {
            if (e.Source != null)
            {
                // ArrayList.Remove and SortedList.Remove do nothing when the item or key is
                // absent.
                m_selectedRealtionsNodes.Remove(e.Source as CheckBoxTreeItem);
                m_selectedRelations.Remove((e.Source as CheckBoxTreeItem).m_publicName);
            }
            bool bChanged = TheRelationFilterHasChanges();
            ApllyRelationsFilterBtn.IsEnabled = bChanged;
            applyRelationFilterImg.Opacity = bChanged ? 1.0 : 0.5;
        }

        /// <summary>
        /// Compares key sets only: different counts mean a change, and with equal counts any
        /// checked key missing from the snapshot means a change. E.g. applied {REFTO} and checked
        /// {REFTO, REFBY} gives true by count; applied {REFTO} and checked {REFBY} gives true
        /// through the loop.
        /// </summary>
        public bool TheRelationFilterHasChanges()
        {
            if(m_lastAppliedRelation==null)
                return false;
            if(m_lastAppliedRelation.Count!=m_selectedRelations.Count)
                return true;
            foreach (string key in m_selectedRelations.Keys)
            {
                if (!(m_lastAppliedRelation.ContainsKey(key)))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Raw depth as entered; 0 stays 0 here, unlike Depth.
        /// </summary>
        public int KDMDepth
        {
            get { return (m_depthCount); }
        }

        public ArrayList KDMFilter
        {
            get
            {
                ArrayList arrayList = new ArrayList();
                return (arrayList);
            }
        }

        public KNProject Project
        {
            get { return m_project; }
            set { m_project = value; }
        }

        /// <summary>
        /// Traversal limit for consumers: 0 becomes int.MaxValue, so no depth means unlimited. E.g.
        /// 0 gives 2147483647 and 4 gives 4.
        /// </summary>
        public int Depth
        {
            get
            {
                return (m_depthCount != 0) ? m_depthCount : int.MaxValue;
            }
        }

        /// <summary>
        /// Created on first read and reused afterwards; ApplyAppFilter looks up linkers through
        /// m_system instead of this instance.
        /// </summary>
        public ApplicationLinkers g_applicationLinkers
        {

            get
            {
                if (m_applicationLinkers == null)
                {
                    m_applicationLinkers = new ApplicationLinkers();
                }
                return (m_applicationLinkers);
            }
        }

        private void NameFilter_HideButton_Click(object sender, RoutedEventArgs e)
        {
            ApplyNameFilter(false);
        }

        private void NameFilter_ShowButton_Click(object sender, RoutedEventArgs e)
        {
            ApplyNameFilter(true);
        }

        /// <summary>
        /// Sends an empty ID list with needClearHidden true, the same request the other Show All
        /// buttons send.
        /// </summary>
        private void NameFilter_ShowAllButton_Click(object sender, RoutedEventArgs e)
        {
            ArrayList arrayList = new ArrayList();
            HideBlocksEventArgs args = new HideBlocksEventArgs();
            args.blockIds = arrayList;
            args.needClearHidden = true;
            HideBlocks(sender, args);
        }

        /// <summary>
        /// Sends every ID from m_allIDsList with needClearHidden true.
        /// </summary>
        private void NameFilter_HideAllButton_Click(object sender, RoutedEventArgs e)
        {
            HideBlocksEventArgs args = new HideBlocksEventArgs();
            args.blockIds = m_allIDsList;
            args.needClearHidden = true;
            HideBlocks(sender, args);
        }

        private void NameFilter_TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Ignored before Initialize completes, so the constructor clearing the text does not
            // enable the buttons.
            if (m_initialized)
            {
                var hasText = NameFilter_TextBox.Text.Length > 0;
                NameFilter_ShowButton.IsEnabled = hasText;
                NameFilter_HideButton.IsEnabled = hasText;
            }
        }


        /// <summary>
        /// Treats criteria as a wildcard pattern. It is regex-escaped, then the escaped ? becomes
        /// any single character and the escaped * any run, matched case-insensitively anywhere in
        /// the text since no anchors are added. E.g. ab*c? becomes ab.*c. and matches XXABzzcQ.
        /// Null or empty criteria match everything.
        /// </summary>
        private static bool DoesTextMatchCriteria(string textToScan, string criteria)
        {
            if (string.IsNullOrEmpty(criteria))
            {
                return true;
            }
            else
            {
                criteria = Regex.Escape(criteria);
                criteria = criteria.Replace("\\?", ".");
                criteria = criteria.Replace("\\*", ".*");
                Regex r = new Regex(criteria, RegexOptions.IgnoreCase);
                return r.IsMatch(textToScan);
            }
        }

        private void ApplyNameFilter(bool showMatching)
        {
            // Criteria are separated by semicolons; an empty piece, such as the one after a
            // trailing semicolon, matches every node because DoesTextMatchCriteria accepts empty
            // criteria.
            ArrayList criteriaList = new ArrayList(NameFilter_TextBox.Text.Split(';'));
            ArrayList matchingIDs = new ArrayList();
            foreach (KNDesignMapNode node in m_designMap.Nodes)
            {
                // A node matches when its DisplayText or ShortText fits a criterion; a node
                // fitting several criteria is added once per criterion.
                foreach (string criteria in criteriaList)
                {
                    if (node == null)
                    {
                        continue;
                    }
                    if (!DoesTextMatchCriteria(node.KNNode.DisplayText, criteria) && !DoesTextMatchCriteria(node.KNNode.ShortText, criteria))
                        continue;
                    matchingIDs.Add(node.ID);

                }
            }
            // Show makes the matches visible and then replaces the selection with them; Hide sends
            // only the matches with needClearHidden false.
            if (showMatching)
            {
                ShowBlocksEventArgs args = new ShowBlocksEventArgs();
                args.blockIds = matchingIDs;
                ShowBlocks(this, args);

                SelectBlocksEventArgs args2 = new SelectBlocksEventArgs();
                args2.blockIds = matchingIDs;
                args2.needClearSelection = true;
                args2.selectOnlyCircular = false;
                SelectBlocks(this, args2);

			}
			else
			{
				HideBlocksEventArgs hideArgs = new HideBlocksEventArgs();
				hideArgs.blockIds = matchingIDs;
				hideArgs.needClearHidden = false;
				HideBlocks(this, hideArgs);
			}
        }

        /// <summary>
        /// Reads the stored depth from a per-user registry key, creating the key if it is absent; a
        /// missing value leaves the text box unchanged.
        /// </summary>
        private void DepthFilter_LoadInitValue()
        {
            RegistryKey depthKey = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\Bentley\ProjectWise\ProjectWise Dependency Service");
            object propVal = depthKey.GetValue("BlockFilterDepth");
            depthKey.Close();
            if (propVal != null)
            {
                // Setting Text raises DepthFilter_NumericUpDownOnTextChanged, which parses it into
                // m_depthCount and writes it back.
                DepthFilter_NumericUpDown.Text = propVal.ToString();
            }
        }


        /// <summary>
        /// Resets depth to 0, which Depth reports as unlimited, stores it and raises DepthChanged
        /// at once, unlike the step buttons, which wait for Apply.
        /// </summary>
        private void DepthFilter_ShowAllButton_Click(object sender, RoutedEventArgs e)
        {
            m_depthCount = 0;

            DepthFilter_NumericUpDown.Text = m_depthCount.ToString();
            DepthFilter_StoreDepth();

            DepthChanged(this, e);
        }

        /// <summary>
        /// Only updates the text; the TextChanged handler stores the value, and DepthChanged comes
        /// later from Apply.
        /// </summary>
        private void DepthFilter_ButtonUp_Click(object sender, RoutedEventArgs e)
        {
            m_depthCount++;
            DepthFilter_NumericUpDown.Text = m_depthCount.ToString();
        }

        private void DepthFilter_ButtonDown_Click(object sender, RoutedEventArgs e)
        {
            // Clamped at 0: stepping down from 0 gives -1, which is reset to 0.
            m_depthCount--;
            if (0 > m_depthCount)
            {
                m_depthCount = 0;
            }
            DepthFilter_NumericUpDown.Text = m_depthCount.ToString();
        }

        /// <summary>
        /// Stores the depth again and raises DepthChanged so the owner reads Depth anew.
        /// </summary>
        private void DepthFilter_ApplyButton_Click(object sender, RoutedEventArgs e)
        {
            DepthFilter_StoreDepth();
            DepthChanged(sender, e);
        }

        /// <summary>
        /// Writes m_depthCount as an integer value under the same per-user key that
        /// DepthFilter_LoadInitValue reads.
        /// </summary>
        private void DepthFilter_StoreDepth()
        {
            RegistryKey depthKey = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\Bentley\ProjectWise\ProjectWise Dependency Service");
            depthKey.SetValue("BlockFilterDepth", m_depthCount);
            depthKey.Close();
        }

        private void AppFilter_HideButton_Click(object sender, RoutedEventArgs e)
        {
            ApplyAppFilter(false);
        }

        private void AppFilter_ShowButton_Click(object sender, RoutedEventArgs e)
        {
            ApplyAppFilter(true);
        }

        private void AppFilter_HideAllButton_Click(object sender, RoutedEventArgs e)
        {
            HideBlocksEventArgs args = new HideBlocksEventArgs();
            args.blockIds = m_allIDsList;
            args.needClearHidden = true;
            HideBlocks(sender, args);
        }

        private void AppFilter_ShowAllButton_Click(object sender, RoutedEventArgs e)
        {
            ArrayList arrayList = new ArrayList();
            HideBlocksEventArgs args = new HideBlocksEventArgs();
            args.blockIds = arrayList;
            args.needClearHidden = true;
            HideBlocks(sender, args);
        }

        /// <summary>
        /// Does nothing when no application is selected in the combo.
        /// </summary>
        private void ApplyAppFilter(bool showMatching)
        {
            if (AppFilter_ComboBox.SelectedItem == null)
            {
                return;
            }
            ArrayList matchingIDs = new ArrayList();
            // Nodes without a legacy object, or whose legacy object type has no linker, are
            // skipped and never match.
            foreach (KNDesignMapNode node in m_designMap.Nodes)
            {
                if (node == null || node.LegacyObject == null)
                {
                    continue;
                }
                // The linker is looked up per node by legacy object type, and it decides whether
                // the selected combo item applies to that object.
                ApplicationLinker linker = m_system.GetApplicationLinkers().GetApplicationLinker(node.LegacyObject.LegacyObjectType);
                if (linker == null)
                {
                    continue;
                }
                bool result = linker.DoesApplicationApply(node.LegacyObject, AppFilter_ComboBox.SelectedItem);
                if (!result)
                {
                    continue;
                }

                matchingIDs.Add(node.ID);
            }
            if (showMatching)
            {
                ShowBlocksEventArgs args = new ShowBlocksEventArgs();
                args.blockIds = matchingIDs;
                ShowBlocks(this, args);

                SelectBlocksEventArgs args2 = new SelectBlocksEventArgs();
                args2.blockIds = matchingIDs;
                args2.needClearSelection = true;
                args2.selectOnlyCircular = false;
                SelectBlocks(this, args2);

			}
			else
			{
				HideBlocksEventArgs hideArgs = new HideBlocksEventArgs();
				hideArgs.blockIds = matchingIDs;
				hideArgs.needClearHidden = false;
				HideBlocks(this, hideArgs);
			}
		}

        /// <summary>
        /// Returns early in DesignNavigator mode, so SetDisplayMode must be called before
        /// Initialize for that mode to skip the relations tree.
        /// </summary>
        private void LoadRelations()
        {
            if (m_displayMode == DisplayMode.DesignNavigator)
            {
                return;
            }
            //Added for repopulation of Relations_TreeView if already loaded (triggered by change in KDM)
            if (Relations_TreeView.Items.Count > 0)
            {
                // An already built tree is kept as it is; only the current check state becomes the
                // applied state, and Apply is disabled.
                m_lastAppliedRelation = (SortedList)m_selectedRelations.Clone();
                ApllyRelationsFilterBtn.IsEnabled = false;
                return;
            }

            // Model and C3dProject are single roots, with C3dProject borrowing Master's picture
            // through its image code; the two direction roots use arrow images and get Master,
            // LinkSet and Set children.
            CheckBoxTreeItem trvItem1 = new CheckBoxTreeItem(LocalizedStrings.RelationModels, m_nodeTypes.GetNodeType(m_constAndImageCodes[_MODEL]).BlockPicture, _MODEL);
            CheckBoxTreeItem trvItem2 = new CheckBoxTreeItem(LocalizedStrings.C3dProjects, m_nodeTypes.GetNodeType(m_constAndImageCodes[_MASTER]).BlockPicture, _C3DPROJECT);
            CheckBoxTreeItem trvItem3 = new CheckBoxTreeItem(LocalizedStrings.RelationRefTo, LocalizedStrings.arrow_left_green, _REFTO);
            CheckBoxTreeItem trvItem4 = new CheckBoxTreeItem(LocalizedStrings.RelationRefBy, LocalizedStrings.arrow_right_green, _REFBY);

            AddRelTreeSubNodes(trvItem3, _REFTO);
            AddRelTreeSubNodes(trvItem4, _REFBY);

            Relations_TreeView.Items.Add(trvItem1);
            Relations_TreeView.Items.Add(trvItem2);
            Relations_TreeView.Items.Add(trvItem3);
            Relations_TreeView.Items.Add(trvItem4);

            // REFTO starts checked; the snapshot below records whatever m_selectedRelations holds
            // at this point as the applied relations.
            trvItem3.m_isChecked = true;

            m_lastAppliedRelation = (SortedList)m_selectedRelations.Clone();
            ApllyRelationsFilterBtn.IsEnabled = false;
        }

        /// <summary>
        /// Each child's public name is the direction code plus a block kind, e.g. REFBY\LinkSet,
        /// matching the public constants used to query RelationEnabled.
        /// </summary>
        private void AddRelTreeSubNodes(CheckBoxTreeItem trvItem, string code)
        {
            CheckBoxTreeItem treeItem1 = new CheckBoxTreeItem(LocalizedStrings.RelationReference, m_nodeTypes.GetNodeType(m_constAndImageCodes[_MASTER]).BlockPicture, code + "\\" + _MASTER);
            CheckBoxTreeItem treeItem2 = new CheckBoxTreeItem(LocalizedStrings.RelationLinkSet, m_nodeTypes.GetNodeType(m_constAndImageCodes[_LINKSET]).BlockPicture, code + "\\" + _LINKSET);
            CheckBoxTreeItem treeItem3 = new CheckBoxTreeItem(LocalizedStrings.RelationSet, m_nodeTypes.GetNodeType(m_constAndImageCodes[_SET]).BlockPicture, code + "\\" + _SET);
            trvItem.Items.Add(treeItem1);
            trvItem.Items.Add(treeItem2);
            trvItem.Items.Add(treeItem3);
        }

        /// <summary>
        /// Replaces the snapshot only when it is null; after a normal Apply it just disables the
        /// button, because the click handler has already taken the snapshot.
        /// </summary>
        private void ApplyCurrentRelations()
        {
            if (m_lastAppliedRelation == null)
            {
                m_lastAppliedRelation = new SortedList();
                m_lastAppliedRelation = (SortedList)m_selectedRelations.Clone();
            }

            ApllyRelationsFilterBtn.IsEnabled = false;
        }



        private void ApllyRelationsFilterBtn_Click(object sender, RoutedEventArgs e)
        {
            // The snapshot is taken before RelationFilterChanged is raised, so handlers calling
            // RelationEnabled already see the new selection.
            m_lastAppliedRelation = (SortedList)m_selectedRelations.Clone();
            RelationFilterChanged.Invoke(sender, e);
            ApplyCurrentRelations();
        }


        /// <summary>
        /// Evaluates los filtros aplicados
        /// </summary>
        public bool RelationEnabled(string key)
        {
            // Answers from the last applied snapshot, not from the current checks, so a box
            // checked but not yet applied reports false. E.g. after applying with REFTO\Master
            // checked, RelationEnabled(REFTO_MASTER) is true.
            if (m_lastAppliedRelation == null)
            {
                return false;
            }
            return m_lastAppliedRelation.ContainsKey(key);
        }


        /// <summary>
        /// Sets the KDM filter information.
        /// </summary>
        /// <param name="depth">The depth.</param>
        /// <param name="designMaps">The design maps.</param>
        public void SetKDMFilterInfo(int depth, ArrayList designMaps)
        {
            m_kdmFilerInfoDepth = depth;
            m_kdmFilerInfoKDMs = designMaps;
        }

        /// <summary>
        /// Replaces the map used by the filters without rebuilding m_allIDsList or the trees, which
        /// Initialize builds.
        /// </summary>
        public void SetDesignMap(KNDesignMap value)
        {
            m_designMap = value;
        }

        /// <summary>
        /// Refills the application combo: null or empty input leaves it cleared and disabled;
        /// otherwise it is enabled with the first entry selected. The AppFilter buttons pick up the
        /// change at the next EnableButtons call.
        /// </summary>
        public ArrayList AppList
        {
            set
            {
                AppFilter_ComboBox.Items.Clear();
                AppFilter_ComboBox.IsEnabled = false;
                if (value == null || value.Count == 0)
                {
                    return;
                }
                if (value.Count > 0)
                {
                    AppFilter_ComboBox.IsEnabled = true;

                    foreach (object appName in value)
                    {
                        AppFilter_ComboBox.Items.Add(appName);
                    }
                    AppFilter_ComboBox.SelectedIndex = 0;
                }
            }

        }

        /// <summary>
        /// Builds the block list from the map's node groups. Each group whose own map node exists
        /// and is not of a group type becomes a root entry, and its members become entries under
        /// it. AddOtherNodes is then given the whole map, and AddCheckBoxTreeItem turns the tree
        /// into check-box items.
        /// </summary>
        private void InitializeBlockFilter()
        {
            if (m_designMap == null)
            {
                return;
            }
            KNDesignMapNodeGroups nodesGroups = m_designMap.NodeGroups;
            if (nodesGroups == null) return;

            // Cleared first so that a second Initialize does not append duplicates.
            BlockFilterBlocksTreeView.Items.Clear();

            KNDesignMapNodeTree tree = new KNDesignMapNodeTree("Circular Refs", false);

            foreach (KNDesignMapNodeGroup key in nodesGroups)
            {
                KNDesignMapNode mapNode = m_designMap.Nodes[key.ID];
                if (mapNode == null || mapNode.KNNode == null || mapNode.KNNode.NodeType.IsGroup) continue;
                KNContainerTreeNode containerNode = new KNContainerTreeNode();
                // An empty ParentID places the group at root level; its members use the group's ID
                // as ParentID.
                containerNode.ParentID = "";
                containerNode.Name = mapNode.KNNode.ShortText;
                containerNode.DesignNodeID = key.ID;
                tree.AddTreeNode(containerNode);

                foreach (KNDesignMapNode node in key.Nodes)
                {
                    containerNode = new KNContainerTreeNode();
                    containerNode.ParentID = key.ID;
                    containerNode.Name = node.KNNode.ShortText;
                    containerNode.DesignNodeID = node.ID;
                    tree.AddTreeNode(containerNode);
                }
            }
            tree.AddOtherNodes(m_designMap, false);
            AddCheckBoxTreeItem(tree);
        }


        /// <summary>
        /// Resyncs each top-level item's check box with m_hiddenNodes: hidden IDs are unchecked and
        /// the others checked. The Check and UnCheck handlers are detached meanwhile, so any event
        /// raised by these changes does not reach BlockFilterTreeviewItemChecked, and re-attaching
        /// leaves one subscription each. The first removal is a no-op, as AddCheckBoxTreeItem
        /// attaches only selection handlers.
        /// </summary>
        private void BlockFilterBlockTreeView_Refresh()
        {
            foreach (CheckBoxTreeItem item in BlockFilterBlocksTreeView.Items)
            {
                item.Check -= BlockFilterTreeviewItemChecked;
                item.UnCheck -= BlockFilterTreeviewItemChecked;

                if (m_hiddenNodes.Contains(item.m_nodeID))
                {
                    item.m_isChecked = false;
                }
                else
                {
                    item.m_isChecked = true;
                }
                item.Check += BlockFilterTreeviewItemChecked;
                item.UnCheck += BlockFilterTreeviewItemChecked;
            }
        }

        /// <summary>
        /// Rebuilds the complete hidden list from every unchecked top-level item and sends it with
        /// needClearHidden true, rather than sending only the item that changed.
        /// </summary>
        private void BlockFilterTreeviewItemChecked(object sender, RoutedEventArgs e)
        {
            ArrayList hideNodes = new ArrayList();
            foreach (CheckBoxTreeItem item in BlockFilterBlocksTreeView.Items)
            {
                if (!item.m_isChecked)
                    hideNodes.Add(item.m_nodeID);
            }
            HideBlocksEventArgs hidArg = new HideBlocksEventArgs();
            hidArg.blockIds = hideNodes;
            hidArg.needClearHidden = true;
            HideBlocks(sender, hidArg);
        }

        /// <summary>
        /// With Ctrl held the item keeps its colors, so a Ctrl-click multi-selection is left alone;
        /// otherwise it is repainted with inactive colors and the current selection list is sent
        /// again.
        /// </summary>
        private void BlockFilterTreeviewItemUnSelected(object sender, RoutedEventArgs e)
        {
            CheckBoxTreeViewItemColor backGround = new CheckBoxTreeViewItemColor();
            
            if (Keyboard.IsKeyDown(Key.LeftCtrl)
                || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                return;
            }
                backGround.m_backGroundBrush = SystemColors.InactiveBorderBrush;
                backGround.m_textBrush = SystemColors.ControlTextBrush;
                (sender as CheckBoxTreeItem).ChangeColor(backGround);

                SelectBlocksEventArgs args = new SelectBlocksEventArgs();
                args.blockIds = m_selectedBlockFilterNodes;
                args.needClearSelection = true;
                args.selectOnlyCircular = false;

                SelectBlocks(this, args);
            
        }

        /// <summary>
        /// Maintains the selection list. A plain click selects just this item, Ctrl toggles it in
        /// or out, and Shift then discards that result and selects the range by index from the
        /// previous anchor to this item in the blocks tree. E.g. anchor at index 2 and click at 5
        /// gives items 2, 3, 4, 5; anchor at 5 and click at 2 gives 5, 4, 3, 2.
        /// </summary>
        private void BlockFilterTreeviewItemSelected(object sender, RoutedEventArgs e)
        {
            if (m_selectedBlockFilterNodes == null)
                m_selectedBlockFilterNodes = new ArrayList();
            m_selectedBlockFilterNodeID = (sender as CheckBoxTreeItem).m_nodeID;
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {

                if (!m_selectedBlockFilterNodes.Contains((sender as CheckBoxTreeItem).m_nodeID))
                {
                    m_selectedBlockFilterNodes.Add((sender as CheckBoxTreeItem).m_nodeID);
                }
                else
                {
                    m_selectedBlockFilterNodes.Remove((sender as CheckBoxTreeItem).m_nodeID);
                }
            }
            else
            {
                m_selectedBlockFilterNodes.Clear();
                m_selectedBlockFilterNodes.Add((sender as CheckBoxTreeItem).m_nodeID);
            }
            if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
            {
                if (m_prevBlockFilterItemSelected == null)
                {
                    m_prevBlockFilterItemSelected = (CheckBoxTreeItem)sender;
                }
                m_selectedBlockFilterNodes.Clear();
                int iPrev = BlockFilterBlocksTreeView.Items.IndexOf(m_prevBlockFilterItemSelected);
                int iSelCurrent = BlockFilterBlocksTreeView.Items.IndexOf((CheckBoxTreeItem)sender);
                // When either item is not a top-level entry of the blocks tree, such as a member
                // of the circular tree, only the clicked item is selected.
                if (iPrev < 0 || iSelCurrent < 0)
                {
                    m_selectedBlockFilterNodes.Add((sender as CheckBoxTreeItem).m_nodeID);
                }
                else if (iPrev < iSelCurrent)
                {
                    for (int i = iPrev; i <= iSelCurrent; ++i)
                    {
                        m_selectedBlockFilterNodes.Add((BlockFilterBlocksTreeView.Items[i] as CheckBoxTreeItem).m_nodeID);
                    }
                }
                else
                {
                    for (int i = iPrev; i >=iSelCurrent; --i)
                    {
                        m_selectedBlockFilterNodes.Add((BlockFilterBlocksTreeView.Items[i] as CheckBoxTreeItem).m_nodeID);
                    }
                }
            }
            // The clicked item becomes the anchor for the next Shift click.
            m_prevBlockFilterItemSelected = (CheckBoxTreeItem)sender;
            SelectBlocksEventArgs args = new SelectBlocksEventArgs();
            args.blockIds = m_selectedBlockFilterNodes;
            args.needClearSelection = true;
            args.selectOnlyCircular = false;

            SelectBlocks(this, args);
            


        }

        /// <summary>
        /// Each folder-tree entry with a node ID becomes a top-level, initially checked item, so
        /// the list shows flat even though the tree records parents; entries without an ID are
        /// skipped.
        /// </summary>
        private void AddCheckBoxTreeItem(KNDesignMapNodeTree nodesTree)
        {
            if (nodesTree == null)
            {
                return;
            }
            ArrayList nameList = nodesTree.GetFolderTree();
            foreach (KNContainerTreeNode node in nameList)
            {
                if (node == null || node.DesignNodeID == null)
                {
                    continue;
                }
                CheckBoxTreeItem item = new CheckBoxTreeItem(node.Name, null, null, node.DesignNodeID);
                item.m_isChecked = true;
                BlockFilterBlocksTreeView.Items.Add(item);
                item.Selected += BlockFilterTreeviewItemSelected;
                item.Unselected += BlockFilterTreeviewItemUnSelected;
            }
        }

        /// <summary>
        /// Runs the repository's document search over the map. A true return is treated as an error
        /// and stops, and an empty result shows a message. Otherwise every block is hidden, then
        /// the blocks whose document ID is among the results are shown and selected. The button is
        /// disabled while searching and re-enabled through EnableButtons on each return path.
        /// </summary>
        private void BlockFilter_Blocks_AdvSearchButton_Click(object sender, RoutedEventArgs e)
        {
            BlockFilter_Blocks_AdvSearchButton.IsEnabled = false;
            SortedList resultList = new SortedList();
            bool bError = m_system.Repository.SearchDocumentsInDesignMap(m_designMap, resultList);
            if (bError)
            {
                EnableButtons();
                return;
            }
            else if (resultList.Count == 0)
            {
                MessageBox.Show(LocalizedStrings.MSG_NoDocumentsFound);
                EnableButtons();
                return;
            }
            HideBlocksEventArgs hideArgs = new HideBlocksEventArgs();
            hideArgs.blockIds = m_allIDsList;
            hideArgs.needClearHidden = true;
            HideBlocks(sender, hideArgs);

            ArrayList blockIds = new ArrayList(resultList.Count);
            foreach (KNDesignMapNode node in m_designMap.Nodes)
            {
                if (node.KNNode == null)
                {
                    continue;
                }
                if (node.KNNode.LegacyObject == null)
                {
                    continue;    
                }
                if (node.KNNode.LegacyObject.Document == null)
                {
                    continue;
                }
                //Workaround a bug in DesignMap GetNodes where to logical doc id is used instead of the document id for the result.
                string documentId = node.KNNode.LegacyObject.Document.ID;
                if ("LOGICAL_DOCUMENT" == documentId)
                {
                    documentId = node.KNNode.LegacyObject.Reference;
                }

                // resultList keys are document IDs; a node is kept only if its document ID, after
                // the substitution above, is one of them.
                if (!resultList.Contains(documentId))
                {
                    continue;
                }
                blockIds.Add(node.ID);
            }

            ShowBlocksEventArgs showArgs = new ShowBlocksEventArgs();
            showArgs.blockIds = blockIds;
            ShowBlocks(this, showArgs);

            SelectBlocksEventArgs args2 = new SelectBlocksEventArgs();
            args2.blockIds = blockIds;
            args2.needClearSelection = true;
            args2.selectOnlyCircular = false;
            SelectBlocks(this, args2);

            EnableButtons();
        }

        /// <summary>
        /// Only DependencyView changes the enabled state of the groups; other modes just record the
        /// mode, which LoadRelations checks.
        /// </summary>
        public void SetDisplayMode(DisplayMode mode)
        {
            m_displayMode = mode;
            switch (mode)
            {
                case DisplayMode.DependencyView:
					ExplorerBarGroupItemNestingFilter.IsEnabled = true;
					ExplorerBarGroupItemRelations.IsEnabled = true;
					ExplorerBarGroupItemAppFilter.IsEnabled = true;
                    BlockFilter_CircularTabItem.IsEnabled = true;
                    break;
            }

        }

        #region For Circular

        /// <summary>
        /// Recolors each top-level block item and its copy in the circular tree, found by ID.
        /// Highlighted and selected items get one fixed background and highlighted unselected items
        /// another, both with the SelectionItem's text color; items not highlighted get the window
        /// colors. A highlighted ID whose value is null keeps its current colors.
        /// </summary>
        private void HighlightBlockFilterBlockNodes(SortedList highlighted_nodes)
        {
            CheckBoxTreeViewItemColor color = new CheckBoxTreeViewItemColor();
            foreach (CheckBoxTreeItem item in BlockFilterBlocksTreeView.Items)
            {
                if (highlighted_nodes.ContainsKey(item.m_nodeID))
                {
                    if (highlighted_nodes[item.m_nodeID] != null)
                    {
                        if (((SelectionItem)highlighted_nodes[item.m_nodeID]).Selected)
                        {
                            color.m_backGroundBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(10, 36, 106));
                            color.m_textBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.A, ((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.R, ((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.G, ((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.B));
                            CheckBoxTreeItem itemInTab = FindTreeViewItemByID(item.m_nodeID, BlockFilter_Circle_TreeView.Items);
                            if (itemInTab != null)
                            {
                                itemInTab.ChangeColor(color);
                            }
                            item.ChangeColor(color);
                        }
                        else
                        {
                            color.m_backGroundBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb( 251, 255, 102));
                            color.m_textBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.A, ((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.R, ((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.G, ((SelectionItem)highlighted_nodes[item.m_nodeID]).textColor.B));
                            CheckBoxTreeItem itemInTab = FindTreeViewItemByID(item.m_nodeID, BlockFilter_Circle_TreeView.Items);
                            if (itemInTab != null)
                            {
                                itemInTab.ChangeColor(color);
                            }
                            item.ChangeColor(color);
                        }
                    }
                }
                else
                {
                    color.m_backGroundBrush = SystemColors.WindowBrush;
                    color.m_textBrush = SystemColors.WindowTextBrush;
                    CheckBoxTreeItem itemInTab = FindTreeViewItemByID(item.m_nodeID, BlockFilter_Circle_TreeView.Items);
                    if (itemInTab != null)
                    {
                        itemInTab.ChangeColor(color);
                    }
                    item.ChangeColor(color);
                }
            }
        }

        /// <summary>
        /// Hides every known ID that is not highlighted, sent as a full list with needClearHidden
        /// true; with no highlights, every ID is sent.
        /// </summary>
        private void BlockFilter_Blocks_ShowHighlightedButton_Click(object sender, RoutedEventArgs e)
        {
            ArrayList hideNodes = new ArrayList();
            if (m_allIDsList != null)
            {
                foreach (string id in m_allIDsList)
                {
                    if (m_highlightedNodes.ContainsKey(id))
                        continue;
                    hideNodes.Add(id);
                }
            }
            HideBlocksEventArgs hidArg = new HideBlocksEventArgs();
            hidArg.blockIds = hideNodes;
            hidArg.needClearHidden = true;
            HideBlocks(sender, hidArg);
        }

        /// <summary>
        /// Hides what is currently visible: the list is every ID not in m_hiddenNodes. E.g. IDs A,
        /// B, C with A hidden sends B and C.
        /// </summary>
        private void BlockFilter_Blocks_InvertVisibleButton_Click(object sender, RoutedEventArgs e)
        {
            ArrayList hideNodes = new ArrayList();
            foreach (string id in m_allIDsList)
            {
                if (m_hiddenNodes.ContainsKey(id))
                    continue;
                hideNodes.Add(id);
            }

            HideBlocksEventArgs hidArg = new HideBlocksEventArgs();
            hidArg.blockIds = hideNodes;
            hidArg.needClearHidden = true;
            HideBlocks(sender, hidArg);
        }

        private void BlockFilter_Blocks_HideAllButton_Click(object sender, RoutedEventArgs e)
        {
            HideBlocksEventArgs hidArg = new HideBlocksEventArgs();
            hidArg.blockIds = m_allIDsList;
            hidArg.needClearHidden = true;
            HideBlocks(sender, hidArg);
        }

        private void BlockFilter_Blocks_ShowAllButton_Click(object sender, RoutedEventArgs e)
        {
            ArrayList hideNodes = new ArrayList();
            HideBlocksEventArgs hidArg = new HideBlocksEventArgs();
            hidArg.blockIds = hideNodes;
            hidArg.needClearHidden = true;
            HideBlocks(sender, hidArg);
        }

        /// <summary>
        /// Sends only the highlighted IDs with needClearHidden false, unlike the buttons that send
        /// a full list.
        /// </summary>
        private void BlockFilter_Blocks_HideHighlightedButton_Click(object sender, RoutedEventArgs e)
        {
            ArrayList hideNodes = new ArrayList(m_highlightedNodes.Keys);
            HideBlocksEventArgs hidArg = new HideBlocksEventArgs();
            hidArg.blockIds = hideNodes;
            hidArg.needClearHidden = false;
            HideBlocks(sender, hidArg);
        }

        /// <summary>
        /// Lets the owner report the hidden set. The list is cloned, so later changes to the
        /// caller's list do not show here, and null clears it. Check boxes and buttons are resynced
        /// on every call; recoloring happens only when needRefresh is set.
        /// </summary>
        public void SetHiddenNodes(SortedList nodes, bool needRefresh)
        {
            if (nodes == null)
            {
                m_hiddenNodes.Clear();
            }
            else
            {
                m_hiddenNodes = (SortedList)nodes.Clone();
            }
            if (needRefresh)
            {
                HighlightBlockFilterBlockNodes(m_highlightedNodes);
            }
            BlockFilterBlockTreeView_Refresh();
            EnableButtons();

        }

        /// <summary>
        /// Stores a clone of the highlighted set, and null clears it. The highlight buttons of both
        /// tabs are enabled only when a non-null, non-empty set is passed.
        /// </summary>
        public void SetHighlightedNodes(SortedList nodes, bool needRefresh)
        {
            bool hasHighlightedNodes = false;
            if (nodes == null)
            {
                m_highlightedNodes.Clear();
            }
            else
            {
                m_highlightedNodes = (SortedList)nodes.Clone();
                hasHighlightedNodes = (nodes.Count > 0 ? true : false);
            }
            if (needRefresh)
            {
                HighlightBlockFilterBlockNodes(m_highlightedNodes);
            }

            BlockFilter_Blocks_HideHighlightedButton.IsEnabled = hasHighlightedNodes;
            BlockFilter_Blocks_ShowHighlightedButton.IsEnabled = hasHighlightedNodes;

            BlockFilter_Circle_HideHighlightedButton.IsEnabled = hasHighlightedNodes;
            BlockFilter_Circle_ShowHighlightedButton.IsEnabled = hasHighlightedNodes;

            EnableButtons();

        }

        /// <summary>
        /// Converts an ID list to SortedList keys with null values; duplicates collapse because
        /// indexer assignment overwrites. nodes must not be null, since it is enumerated.
        /// </summary>
        public void SetHiddenNodes(ArrayList nodes, bool needRefresh)
        {
            SortedList sortedNodes = new SortedList();
            foreach (string key in nodes)
            {
                sortedNodes[key] = null;
            }
            SetHiddenNodes(sortedNodes, needRefresh);
        }

        /// <summary>
        /// Skips the reload only when circulars were loaded before for the map's current
        /// AutomaticRoot, a snapshot exists and the checked relations equal the applied ones.
        /// </summary>
        private bool CircularNeedsReload()
        {

            if((m_circleReload_automaticRoot!=null)
                &&(m_circleReload_automaticRoot==m_designMap.AutomaticRoot)
                && (m_lastAppliedRelation != null)
                && !TheRelationFilterHasChanges())
                return false; //no reload needed...

                return true;
        }


        /// <summary>
        /// Adds one group item labeled nodeName with an empty node ID, plus a child for each block
        /// ID in the cycle. The children are wired to the same selection handlers as the blocks
        /// tree, so clicking a member selects that block. Each ID must exist in the map's nodes, as
        /// its KNNode is read.
        /// </summary>
        private void AddSingleCircularRel(ArrayList circular, string nodeName)
        {
            KNDesignMapNodes allNodes = m_designMap.Nodes;
            CheckBoxTreeItem nodeItems = new CheckBoxTreeItem(nodeName, null, nodeName, string.Empty);
            foreach (string id in circular)
            {
                KNDesignMapNode node = allNodes[id];
                CheckBoxTreeItem subTreeItem = new CheckBoxTreeItem(node.KNNode.ShortText, null, node.KNNode.ShortText, node.ID);
                subTreeItem.Selected += BlockFilterTreeviewItemSelected;
                subTreeItem.Unselected += BlockFilterTreeviewItemUnSelected;
                nodeItems.Items.Add(subTreeItem);
            }
            nodeItems.m_isChecked = true;
            BlockFilter_Circle_TreeView.Items.Add(nodeItems);
        }

        /// <summary>
        /// Rebuilds the circular tree from FindCircularRelations, adding one group per cycle
        /// labeled through CircularFormat with a number starting at 1.
        /// </summary>
        private void LoadCircularRelations()
        {

                if (!CircularNeedsReload())
                    return; // Already loaded...

            if (m_designMap == null)
            {
                BlockFilter_Circle_TreeView.Items.Clear();
            }
            BlockFilter_Circle_TreeView.Items.Clear();
            ArrayList circulars = m_designMap.FindCircularRelations();
            if (circulars == null)
            {
                return;
            }
            if (circulars.Count < 1)
            {
                return;
            }
            string format = LocalizedStrings.CircularFormat;
            int i = 1;
            foreach (ArrayList circular in circulars)
            {
                AddSingleCircularRel(circular, string.Format(format, i));
                // After the 1000th group the user is asked once whether to go on; answering No
                // stops adding groups.
                if (1000 == i )
                {
                    if (MessageBoxResult.No == MessageBox.Show(string.Format(LocalizedStrings.MSG_ContinueLoadingCircularReferences, i, circulars.Count), LocalizedStrings.MSG_Title_Continue, MessageBoxButton.YesNo, MessageBoxImage.Question))
                    {
                        break;
                    }
                }
                ++i;
            }

            // Recording the root lets CircularNeedsReload skip a later call for the same root; the
            // early returns above leave it unchanged.
            m_circleReload_automaticRoot = m_designMap.AutomaticRoot;
        }

        /// <summary>
        /// AutomaticRoot of the map when circulars were last loaded; null until a load reaches the
        /// end of LoadCircularRelations.
        /// </summary>
        private string m_circleReload_automaticRoot = null;

        #endregion // For Circular


        /// <summary>
        /// Derives button states from the map and m_hiddenNodes: Show All needs something hidden,
        /// Hide All needs fewer hidden blocks than nodes, and Invert needs both. E.g. 5 nodes with
        /// 2 hidden enables all three; with 5 hidden only Show All; with 0 hidden only Hide All.
        /// </summary>
        private void EnableButtons()
        {

            bool needsShowAll = false;
            bool needsHideAll = false;
            bool needInvertVisible = false;
            bool hasNodes = false;
            if (m_designMap != null)
            {
                hasNodes = m_designMap.Nodes.Count > 0;
            }
            if (m_hiddenNodes != null)
            {
                needInvertVisible = m_hiddenNodes.Count > 0;
                needsShowAll = m_hiddenNodes.Count != 0;
                if (m_designMap != null)
                {
                    needsHideAll = !(m_designMap.Nodes.Count == m_hiddenNodes.Count);
                    needInvertVisible &= needsHideAll;
                }
            }
            // The application buttons also need an application selected in the combo.
            AppFilter_HideButton.IsEnabled = hasNodes && AppFilter_ComboBox.SelectedIndex >= 0;
            AppFilter_ShowButton.IsEnabled = hasNodes && AppFilter_ComboBox.SelectedIndex >= 0;
            AppFilter_HideAllButton.IsEnabled = needsHideAll;
            AppFilter_ShowAllButton.IsEnabled = needsShowAll;

            NameFilter_HideAllButton.IsEnabled = needsHideAll;
            NameFilter_ShowAllButton.IsEnabled = needsShowAll;

            BlockFilter_Blocks_AdvSearchButton.IsEnabled = hasNodes;
            BlockFilter_Blocks_HideAllButton.IsEnabled = needsHideAll;
            BlockFilter_Blocks_InvertVisibleButton.IsEnabled = needInvertVisible;
            BlockFilter_Blocks_ShowAllButton.IsEnabled = needsShowAll;

            BlockFilter_Circle_HideAllButton.IsEnabled = needsHideAll;
            BlockFilter_Circle_ShowAllButton.IsEnabled = needsShowAll;
        }

        #region Functions to handel the methods

        /// <summary>
        /// Depth-first search through the items and their children, returning the first item with
        /// the given node ID, or null; every item must be a CheckBoxTreeItem, since the foreach
        /// casts each one.
        /// </summary>
        private CheckBoxTreeItem FindTreeViewItemByID(string nodeID, ItemCollection treeViewItems)
        {
            foreach (CheckBoxTreeItem item in treeViewItems)
            {
                if (item.m_nodeID == nodeID)
                {
                    return item;
                }
                CheckBoxTreeItem itemInside = FindTreeViewItemByID(nodeID, item.Items);
                if (itemInside != null)
                {
                    return itemInside;
                }
            }
            return null;
        }

        /// <summary>
        /// Sizes both block trees so they reach the bottom of main_ListBox: from the list's bottom
        /// edge it subtracts the group's top, its header toggle button, the tab header, the toolbar
        /// and a fixed margin, with a floor of 96. The header is found three levels down the
        /// group's visual tree, so this depends on that template.
        /// </summary>
        private void BlockFilterExpanderRecalculateHeight()
        {
            if (m_initialized)
            {
                System.Windows.Point expPoint = new System.Windows.Point();
                System.Windows.Point listPoint = new System.Windows.Point();
                expPoint = ExplorerBarGroupItemBlockFilter.PointToScreen(new System.Windows.Point(0, 0));
                listPoint = main_ListBox.PointToScreen(new System.Windows.Point(0, 0));

                System.Windows.DependencyObject child = System.Windows.Media.VisualTreeHelper.GetChild(ExplorerBarGroupItemBlockFilter, 0);
                System.Windows.DependencyObject grandChild = System.Windows.Media.VisualTreeHelper.GetChild(child, 0);
                System.Windows.DependencyObject greatGrandChild = System.Windows.Media.VisualTreeHelper.GetChild(grandChild, 0);

                double height = listPoint.Y + main_ListBox.ActualHeight - expPoint.Y - (greatGrandChild as System.Windows.Controls.Primitives.ToggleButton).ActualHeight
                    - BlockFilter_BlocksTabItem.ActualHeight - blockToolbar.ActualHeight - 25;
                if (height < 96)
                    height = 96;
                BlockFilterBlocksTreeView.Height = height;
                BlockFilter_Circle_TreeView.Height = height;
            }
        }

        private void BlockFilterResizeEvent(object sender, RoutedEventArgs e)
        {
            BlockFilterExpanderRecalculateHeight();
        }

        private void ExplorerBarGroupItemBlockFilter_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            BlockFilterExpanderRecalculateHeight();
        }

        private void ExplorerBarGroupItemBlockFilter_Collapsed(object sender, RoutedEventArgs e)
        {
            // Removing with a new delegate works because delegates for the same target and method
            // compare equal.
            ExplorerBarGroupItemNameFilter.RemoveHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
            ExplorerBarGroupItemAppFilter.RemoveHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
            ExplorerBarGroupItemNestingFilter.RemoveHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
            ExplorerBarGroupItemRelations.RemoveHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
        }

        private void ExplorerBarGroupItemBlockFilter_Expanded(object sender, RoutedEventArgs e)
        {
            // While the block filter group is expanded, size changes of the other groups trigger a
            // recalculation of the tree heights.
            ExplorerBarGroupItemNameFilter.AddHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
            ExplorerBarGroupItemAppFilter.AddHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
            ExplorerBarGroupItemNestingFilter.AddHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
            ExplorerBarGroupItemRelations.AddHandler(FrameworkElement.SizeChangedEvent, new RoutedEventHandler(BlockFilterResizeEvent));
        }
        #endregion

	}
}
