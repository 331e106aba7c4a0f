/*
 * Registers view retriever factories that map DMS and ODS class names to retriever types, once the
 * class-factory-loaded event arrives. The hook reports the single application type it handles.
 * EventCallback reacts only to that type with hook code 0 and calls AddHandlers. AddHandlers
 * guards itself with a double check of m_initialized around a lock, so repeated or concurrent
 * events register the factories only once per instance.
 */
namespace Bentley.ECOM.ProjectWiseProvider
    {
    using DMSServerExtension;
    using Bentley.ECSystem.Extensibility;

    /// <summary>
    /// Class to intialize view retrievers.
    /// </summary>
    [ECExtension]
    public class ViewRetrieverInitializer : IEventHookHandler
        {
        /// <summary>
        /// Holds the one application type this hook advertises; it must equal the literal that
        /// EventCallback compares against.
        /// </summary>
        private static string[] s_applicationTypes = new string[] { "Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent" };

        /// <summary>
        /// Set only after every registration call inside the lock has returned.
        /// </summary>
        private bool m_initialized;

        /// <summary>
        /// Initializes a new instance of the ViewRetrieverInitializer class.
        /// </summary>
        public ViewRetrieverInitializer ()
            {
            }

        /// <summary>
        /// Gets the types of events that are handled by this eventhook.
        /// </summary>
        public string[] ApplicationTypes
            {
            get
                {
                return ViewRetrieverInitializer.s_applicationTypes;
                }
            }

        /// <summary>
        /// Handles the event.
        /// </summary>
        /// <param name="application">Application type.</param>
        /// <param name="hookCode">Hook code.</param>
        /// <param name="args">Arguments.</param>
        /// <param name="returnCode">Return code.</param>
        /// <returns>
        /// True if event handler handles the call.
        /// </returns>
        public bool EventCallback (string application, int hookCode, object args, ref int returnCode)
            {
            // Any other application or hook code returns false and leaves returnCode untouched.
            if (application == "Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent" &&
                hookCode == 0)
                {
                this.AddHandlers ();
                return true;
                }

            return false;
            }

        private void AddHandlers ()
            {
            // The unlocked check is a fast path. The second check inside the lock covers two
            // threads that both passed this one.
            if (this.m_initialized)
                {
                return;
                }

            lock (this)
                {
                if (this.m_initialized)
                    {
                    return;
                    }

                // Several class names share a retriever type: GenericViewRetriever serves saved
                // queries, searches, custom folders and custom links. ComponentViewRetriever
                // serves ODSComponent and ODSFolder. DocumentViewRetriever serves DMSDocument and
                // DMSEnvironment.
                DmsObjectClassFactory dmsObjectClassFactory = DmsObjectClassFactory.GetInstance ();
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSDocument", new ViewRetrieverFactory<DocumentViewRetriever> ());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSFolder", new ViewRetrieverFactory<FolderViewRetriever> ());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSSavedQuery", new ViewRetrieverFactory<GenericViewRetriever> ());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSSearch", new ViewRetrieverFactory<GenericViewRetriever> ());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("ODSComponent", new ViewRetrieverFactory<ComponentViewRetriever> ());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("ODSFolder", new ViewRetrieverFactory<ComponentViewRetriever>());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSComponentByElementId", new ViewRetrieverFactory<ComponentByElementViewRetriever>());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSCustomFolder", new ViewRetrieverFactory<GenericViewRetriever>());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSCustomLink", new ViewRetrieverFactory<GenericViewRetriever>());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSCustomSearch", new ViewRetrieverFactory<CustomSearchViewRetriever>());
                dmsObjectClassFactory.RegisterViewRetrieverClassFactory ("DMSEnvironment", new ViewRetrieverFactory<DocumentViewRetriever>());
 				// Set last, so an exception part-way through the registrations leaves the flag
 				// false.
 				this.m_initialized = true;
                }
            }
        }
    }
