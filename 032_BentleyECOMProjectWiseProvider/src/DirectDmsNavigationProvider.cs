/*
 * Implements navigation over the document-management server by converting between navigation
 * nodes, typed keys, ODS nodes and monikers. Keys and instances are parsed or looked up as ODS
 * nodes and turned into navigation nodes by DmsFolderEnumerator. Children are listed by a new
 * DmsFolderEnumerator on each call, and folder info is delegated to DmsNavigationHelper.
 */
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
    internal class DirectDmsNavigationProvider : IDmsNavigationProvider
        {
        /// <summary>
        /// No null check is made here; CreateNavNodeFromOdsTreeNode returns null when the parse
        /// yields null.
        /// </summary>
        NavNode IDmsNavigationProvider.GetOdsNodeByKey(RepositoryConnection connection, ECTypedKey key, IExtendedParameters contextMap)
            {
            return DmsFolderEnumerator.CreateNavNodeFromOdsTreeNode (connection, OdsNode.Parse (connection, key));
            }

        /// <summary>
        /// The navigation node's key is parsed back into an ODS node, and the moniker comes from
        /// that node.
        /// </summary>
        string IDmsNavigationProvider.GetOdsMonikerByNode(RepositoryConnection connection, NavNode navNode, IExtendedParameters contextMap)
            {
            OdsNode node = OdsNode.Parse (connection, navNode.Key);
            return node.GetMoniker();
            }

        IChildNodeEnumerator IDmsNavigationProvider.GetChildNodeEnumerator(RepositoryConnection connection, NavNode ecNavNode, IExtendedParameters contextMap)
            {
            return new DmsFolderEnumerator (connection, ecNavNode, contextMap);
            }

        /// <summary>
        /// Only the connection, project number and callback are passed on; the key and context map
        /// do not affect the result.
        /// </summary>
        void IDmsNavigationProvider.GetFolderInfo(RepositoryConnection connection, ECTypedKey key, IExtendedParameters contextMap, int projectNo, FolderEnumDelegate callback)
            {
            DmsNavigationHelper.GetFolderInfo (connection, projectNo, callback);
            }

        NavNode IDmsNavigationProvider.GetOdsNodeByInstance(RepositoryConnection connection, IECInstance instance, IExtendedParameters contextMap)
            {
            OdsNode odsNode = ODSApi.GetNodeForOdsInstance(connection, instance);
            // An instance with no matching ODS node gives null rather than an exception.
            if (odsNode == null)
                {
                return null;
                }

            return DmsFolderEnumerator.CreateNavNodeFromOdsTreeNode(connection, odsNode);
            }
        }
    }
