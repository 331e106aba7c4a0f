/*
 * Lists the children of a navigation node in the ODS tree and turns ODS nodes into navigation
 * nodes. The enumerator keeps the connection, parent node and context it was built with and uses
 * them when child nodes are requested through the interface. Subfolder enumeration instead goes to
 * a shared helper with a project number. Document-folder children are resolved through the
 * navigation provider passed in. All other ODS nodes are built by CreateNavNodeFromOdsTreeNode,
 * which also picks their image keys.
 */
using System.Collections.Generic;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.EC.AbstractUI;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.View;
using Bentley.Collections;
using DMSServerExtension;
using DmsUtility;
using ECNavigation = Bentley.EC.Presentation.Navigation.NavNode;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    //-----------------------------------------------------------------------------------------------------
    // Friends: no one
    //-----------------------------------------------------------------------------------------------------
    internal class DmsFolderEnumerator : IChildNodeEnumerator
        {
        /// <summary>
        /// The connection, parent node and context are captured at construction exactly as given,
        /// with no null check, and reused for every child lookup.
        /// </summary>
        private RepositoryConnection    m_connection;
        private NavNode                 m_ecNavNode;
        private IExtendedParameters     m_contextMap;

        //-----------------------------------------------------------------------------------------------------
        // Constructor
        //-----------------------------------------------------------------------------------------------------
        public DmsFolderEnumerator (RepositoryConnection connection, NavNode ecNavNode, IExtendedParameters contextMap)
            {
            m_connection    = connection; 
            m_ecNavNode     = ecNavNode;
            m_contextMap    = contextMap;
            }
            
        /// <summary>
        /// The parent is identified only by the project number passed here, not by the stored
        /// navigation node.
        /// </summary>
        void IChildNodeEnumerator.EnumerateSubfolders(int parentProjectNo, FolderEnumDelegate callback)
            {
            DmsNavigationHelper.EnumerateSubfolders(m_connection, parentProjectNo, callback);
            }

        List<NavNode> IChildNodeEnumerator.GetODSNodeChildNodes(int pageSize, NavigationProvider provider)
            {
            return this.GetODSNodeChildNodes(m_connection, m_ecNavNode, pageSize, m_contextMap, provider);
            }

        /// <summary>
        /// Returns the child ECNavigationNodes according to the child ODS nodes of this 
        /// NavNode.
        /// </summary>
        /// <param name="connection">The connection object.</param>
        /// <param name="navNode">The object of navNode.</param>
        /// <param name="contextMap">The context map parameter dictionary.</param>
        private List<NavNode> GetODSNodeChildNodes(RepositoryConnection connection, NavNode navNode, int pageSize, IExtendedParameters contextMap, NavigationProvider provider)
            {
            List<NavNode> resultList = new List<NavNode>();
            ECTypedKey key = navNode.Key;
            // For a DMSFolder node, children are fetched under the key of the ODS component root
            // node created for that folder rather than under the folder's own key.
            if (navNode.Key.ClassName == "DMSFolder")
                {
                NavNode navigationNode = PWNavigationProvider.CreateOdsComponentRootNode(connection, navNode);
                key = navigationNode.Key;
                }
            OdsNode[] odsNodes = ODSApi.GetOdsTreeChildNodeList(connection, key);
            foreach (OdsNode odsNode in odsNodes)
                {
                // Document folders are resolved by the provider from their key, so they come back
                // as the provider builds them, not through the ODS mapping below.
                if (odsNode.nodeType == OdsNode.DOCUMENTFOLDER)
                    {
                    resultList.Add(provider.GetNodeFromKey(connection, odsNode.MakeKey(), contextMap));
                    }
                else
                    {
                    resultList.Add(DmsFolderEnumerator.CreateNavNodeFromOdsTreeNode(connection, odsNode));
                    }
                }
            // Children keep the order of the array returned by ODSApi, and an empty array gives an
            // empty list.
            return resultList;
            }

        /// <summary>
        /// Creates an EC NavigationNode based on an ODS node.
        /// </summary>
        /// <param name="connection">The connection object.</param>
        /// <param name="odsNode">An object of odsNode</param>
        public static NavNode CreateNavNodeFromOdsTreeNode(RepositoryConnection connection, OdsNode odsNode)
            {
            // A null ODS node gives a null navigation node, which the lookup methods in the
            // navigation provider pass on to their callers.
            if (odsNode == null)
                {
                return null;
                }

            NavNode navNode = new NavNode(odsNode.MakeKey());
            navNode.Label = odsNode.Label;
            navNode.HasChildren = odsNode.HasChildren;
            // Instance nodes get a class icon keyed by the EC class name looked up from classId.
            // ODS folder nodes get a folder icon keyed by the folder ID as text, and all others
            // get the generic ODSComponent icon. The collapsed and expanded states always use
            // equal keys.
            if (odsNode.IsInstanceNode)
                {
                navNode.CollapsedImageID = PWNavigationProvider.CreateImageKey(PWImageProvider.IMAGE_ODS_CLASS_ICON,
                    ODSApi.GetOdsClassECName(connection, odsNode.classId));
                navNode.ExpandedImageID = navNode.CollapsedImageID;
                }
            else if (odsNode.IsOdsFolderNode)
                {
                navNode.CollapsedImageID = PWNavigationProvider.CreateImageKey(PWImageProvider.IMAGE_ODS_FOLDER_ICON,
                    odsNode.ID.ToString());
                navNode.ExpandedImageID = navNode.CollapsedImageID;
                }
            else
                {
                navNode.CollapsedImageID = PWNavigationProvider.CreateImageKey(PWImageProvider.IMAGE_ODS_ICON, "ODSComponent");
                navNode.ExpandedImageID = PWNavigationProvider.CreateImageKey(PWImageProvider.IMAGE_ODS_ICON, "ODSComponent");
                }

            return navNode;
            }
        }
    }
