/*
 * Hooks the ProjectWise provider's class-factory-loaded event and, on hook code 1, registers this
 * assembly's handlers. It registers query handling for DMSMapDefinition, the FolderBackground
 * relationship, a spatial executor for DMSMapDefinition, and RetrieveLocationsHandler wrappers for
 * DMSDocument and DMSFolder. Initialization uses double-checked locking on a static flag that is
 * set only after every registration succeeds, so repeated or concurrent events do not register
 * twice. The callback returns true for every event, including ones it ignores.
 */
using System;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.Exceptions;
using Bentley.EC.Persistence.Query;
using DMSServerExtension;

namespace DMSSpatialServerExtension
    {
    [ECExtension]
    public class SpatialExtension: Bentley.ECSystem.Extensibility.IEventHookHandler
        {
        /// <summary>
        /// The only event subscribed to; the same string is checked again in EventCallback.
        /// </summary>
        static string[] s_applicationTypes = new String[1] { "Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent" };
        private static object  s_synchroot = new object();
        /// <summary>
        /// Read without the lock for the fast path, and set only inside the lock.
        /// </summary>
        private static bool s_initialized = false;

        public virtual string[] ApplicationTypes
            {
            get { return s_applicationTypes; }
            }

        public virtual bool EventCallback (string application, int hookCode, object args, ref int returnCode)
            {
            if ((application.Equals("Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent")) && (hookCode == 1))
                {
                Initialize();
                }
            return true;
            }

        private static void Initialize()
            {
            if (s_initialized)
                {
                return;
                }
            using (new DmsUtility.@lock (SpatialExtension.s_synchroot))
                {
                // The second check stops a thread that was waiting on the lock from repeating
                // registrations another thread has already completed.
                if (s_initialized)
                    {
                    return;
                    }
                // Get Dms Object class factory and register custom handlers
                DmsObjectClassFactory factory = DmsObjectClassFactory.GetInstance();

                factory.RegisterQueryClassFactory ("DMSMapDefinition", new RequestHandlerFactory<MapDefinitionHandler>());
                factory.RegisterRelationshipClassFactory ("FolderBackground", new RelationshipHandlerFactory<FolderBackgroundHandler>());

                factory.RegisterExecutorClassFactory("DMSMapDefinition", new OperationExecutorFactory<SpatialExecuteHandler>());

                var documentExecutorClassFactory = new WrappedOperationExecutorFactory<RetrieveLocationsHandler>();
                // The wrapper is registered first, and whatever the registration call returns is
                // then stored as its WrappedFactory.
                documentExecutorClassFactory.WrappedFactory = factory.RegisterExecutorClassFactory("DMSDocument", documentExecutorClassFactory);

                var folderExecutorClassFactory = new WrappedOperationExecutorFactory<RetrieveLocationsHandler>();
                // The folder class follows the same pattern with its own wrapper instance, so the
                // two classes keep separate WrappedFactory values.
                folderExecutorClassFactory.WrappedFactory = factory.RegisterExecutorClassFactory("DMSFolder", folderExecutorClassFactory);

                // The flag is set last, so if any registration throws it stays false and a later
                // event retries the whole sequence.
                s_initialized = true;
                }
            }
        }
    }
