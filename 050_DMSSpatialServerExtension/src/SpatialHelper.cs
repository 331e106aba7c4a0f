/*
 * Provides one SpatialHelper per context store. GetInstance looks it up under the key
 * "SpatialHelper" and, if it is absent or null, creates one under a static lock, adds it to the
 * context and calls LoadLibraryW. The class also keeps a static native library handle, a guard
 * that throws when a native function pointer is null, and a conversion from a native GUID pointer
 * to System.Guid. The private constructor leaves GetInstance as the only way to obtain a helper.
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
    public unsafe partial class SpatialHelper
        {
        #region Initializer
        private static object s_synchroot = new object();
        private static unsafe HINSTANCE__* s_geoapiLibrary = null;

        /// <summary>
        /// Returns true rather than void so the check can sit inside a condition; a null pointer
        /// throws instead of returning false.
        /// </summary>
        private bool CheckFunction (void* fn)
            {
            if (IntPtr.Zero == (IntPtr)fn)
                {
                throw new Exception("Spatial extension not found");
                }
            return true;
            }
        #endregion

        private static int s_spatialDSType = 1, s_extendedDSType = 2;

        public static SpatialHelper GetInstance (Bentley.Collections.IReadAndRemoveNamedValues<object> contextReader, Bentley.Collections.IAddAndSetNamedValues<object> contextWriter)
            {
            SpatialHelper helper = null;
            // Fast path without the lock: an existing non-null helper is returned directly.
            if (!contextReader.TryGetValueAs("SpatialHelper", out helper) || null == helper)
                {
                using (new DmsUtility.@lock(SpatialHelper.s_synchroot))
                    {
                    // Checked again under the lock so that two callers racing on an empty context
                    // do not both add a helper.
                    if (contextReader.TryGetValueAs("SpatialHelper", out helper) && null != helper)
                        {
                        return helper;
                        }
                    helper = new SpatialHelper();
                    contextWriter.Add("SpatialHelper", helper);

                    // LoadLibraryW runs only on the path that created a new helper, never for one
                    // already in the context.
                    LoadLibraryW();                      
                    }
                }
            return helper;
            }

        private SpatialHelper ()
            {
            }

        public static Guid ConvertLPCGUIDToGuid (_GUID *input)
            {
            // PtrToStructure copies the GUID bytes at input into a new managed Guid, so input must
            // point to a valid GUID.
            return  (Guid)System.Runtime.InteropServices.Marshal.PtrToStructure ((IntPtr)input, typeof (Guid));
            }
        }
    }
