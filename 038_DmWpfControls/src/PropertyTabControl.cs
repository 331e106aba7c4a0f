/*
 * Shows a design map node's name, block type and revision in named XAML controls. Assigning
 * DesignMapNode drives the display: a node fills the controls through UpdateData, which also
 * replaces the active node with a clone, and null blanks them.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

namespace DmWpfControls
{
    public partial class PropertyTabControl : UserControl
    {
        //Private data members
        private DranoTo.KNNode       m_activeNode;
        private DranoTo.KNDesignMapNode m_DesignNode;

        public bool Visible
        {
            get { return IsVisible; }
        }

        public DranoTo.KNNode ActiveNode
        {
            get { return m_activeNode; }
            set { m_activeNode = value; }
        }

        public DranoTo.KNDesignMapNode DesignMapNode
        {
            get { return m_DesignNode; }
            set
            {
                m_DesignNode = value;
                if (m_DesignNode != null)
                {
                    UpdateData(m_DesignNode);
                }
                else
                {
                    m_nameTextBox.Text = string.Empty;
                    m_blockTypeValueLabel.Content = string.Empty;
                    m_revisionValueLable.Content = string.Empty;
                }
            }
        }

        public PropertyTabControl()
        {
            // Creates the named controls from XAML, so DesignMapNode must not be assigned before
            // this runs.
            this.InitializeComponent();
        } // PropertyTabControl ()


        /// <summary>
        /// Precondition: node and node.KNNode must be non-null. It does not store node in
        /// DesignMapNode, so calling it directly leaves that property unchanged.
        /// </summary>
        public void UpdateData(DranoTo.KNDesignMapNode node)
        {
            m_activeNode = node.KNNode.Clone();
            m_nameTextBox.Text = m_activeNode.DisplayText;
            // The revision is divided by 100 before it is converted to text.
            m_revisionValueLable.Content = Convert.ToString(m_activeNode.CurrentRevision / 100);
            m_blockTypeValueLabel.Content = m_activeNode.NodeType.DisplayName;
        }
    }
}
