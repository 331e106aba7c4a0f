/*
 * Extends the default execute handler so that backing-file retrieval for an instance carrying a
 * "SpatiallyLinkedDocument" extended-data entry fetches the linked document's file instead. After
 * the base retrieval runs on the document instance, the document's file and lock descriptors,
 * where present, are copied onto the original instance, so the caller finds them on the instance
 * it asked about. Instances without that entry go through the base retrieval unchanged.
 */
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem;
using DMSServerExtension;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.Exceptions;
using Bentley.EC.Persistence.Query;

namespace DMSSpatialServerExtension
    {
    public class SpatialExecuteHandler: ExecuteHandler
        {
        public SpatialExecuteHandler (ExecutionData executionData)
            : base (executionData) 
            {
            }

        protected override void RetrieveFile(RetrieveBackingFileOperation operation, bool needsLock, IECInstance instance, IExecutionStatusController delayedExceptionHandler, ref IEnumerable<IECInstance> references)
            {
            if (!instance.ExtendedData.ContainsKey("SpatiallyLinkedDocument"))
                {
                base.RetrieveFile(operation, needsLock, instance, delayedExceptionHandler, ref references);
                }
            else
                {
                IECInstance docInstance = instance.ExtendedData["SpatiallyLinkedDocument"] as IECInstance;
                // The operation, lock flag and handler passed here are the caller's own, and
                // because references is passed by ref, whatever the base call sets reaches the
                // caller.
                base.RetrieveFile(operation, needsLock, docInstance, delayedExceptionHandler, ref references);

                FileBackedDescriptor descr = null;
                // A descriptor missing on the document leaves the instance's existing value
                // untouched; only descriptors that are found get copied.
                if (NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(docInstance.ExtendedData, out descr))
                    {
                    NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.SetIn(instance.ExtendedDataValueSetter, descr);
                    }

                LockDescriptor descr2 = null;
                if (NamedValueAccessor<LockDescriptor, LockDescriptor>.TryGetFrom(docInstance.ExtendedData, out descr2))
                    {
                    NamedValueAccessor<LockDescriptor, LockDescriptor>.SetIn(instance.ExtendedDataValueSetter, descr2);
                    }
                }

            }
        }
	}
