/*
 * Fills an ECView for a repository connection on behalf of the presentation layer. GetView rejects
 * a null connection, then ignores connections whose plugin ID differs from the one this provider
 * reports, so other plugins' repositories are left untouched. A null navigation node means the
 * root, which is built only when the repository state is OpenedRw. Other nodes are skipped unless
 * Utility.IsProjectWiseKey accepts their key; otherwise a factory picks a retriever for the node's
 * type, and that retriever writes into the view.
 */
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.View;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Extensibility;
using Bentley.EC.AbstractUI;
using Bentley.EC.Presentation.Navigation;
using DMSServerExtension;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    [ECExtension]
    public class ProjectWiseViewProvider : ViewProvider
        {
        private const string PROVIDER_NAME = "ProjectWiseViewProvider";
        internal static readonly string PROPERTY_ACCESSOR_SYNTAX = PWViewConstants.PROPERTY_ACCESSOR_SYNTAX;

        public ProjectWiseViewProvider ()
            {
            }

        public override ECPluginIdentifier GetECPluginIdentifier (Bentley.ECSystem.Session.ECSession ecSession)
            {
            return Utility.GetECPluginIdentifier (ecSession);
            }

        public override void GetView (RepositoryConnection connection,
                                     ECView ecView,
                                     NavNode navNode,
                                     string[] requiredFields,
                                     IExtendedParameters contextMap)
            {
            Logger.Instance.debug ("PWViewProvider.GetView");
            if (connection == null)
                {
                throw Bentley.Exceptions.ThrowingPolicy.Apply (new System.ArgumentNullException ("connection"));
                }
            // Compares only the ECPluginID values; on a mismatch the method returns and leaves the
            // view as it was.
            if (connection.RepositoryIdentifier.ECPluginID != GetECPluginIdentifier (connection.Session).ECPluginID)
                return;
            if (navNode == null)
                {
                GetRootView (connection, ecView, requiredFields, contextMap);
                return;
                }
            if (!Utility.IsProjectWiseKey (navNode.Key))
                return;
            // Bundles the connection, required fields and context map so that the retriever built
            // next can use them.
            DMSServerExtension.GetViewData getViewData = new DMSServerExtension.GetViewData (connection, requiredFields, contextMap);
            //create different retriever with respect to different navNode type.
            var retriever = DmsObjectClassFactory.GetInstance ().CreateViewRetriever (navNode, getViewData);
            retriever.GetView (ecView, navNode);
            }

        private void GetRootView (RepositoryConnection connection,
                                 ECView ecView,
                                 string[] requiredFields,
                                 IExtendedParameters contextMap)
            {
            DMSRepositoryProvider dmsRepositoryProvider = new DMSRepositoryProvider ();
            // Any state other than OpenedRw, read-only included, returns early and leaves the root
            // view unfilled.
            if ((int) ((RepositoryConnectionProvider) dmsRepositoryProvider).GetState (connection, null) != (int) DmsEnum.RepoState.OpenedRw)
                {
                return;
                }
            ECViewHelper.BuildNavNodeView (connection.Session, ecView, contextMap);
            }
        }
    }
