/*
 * Answers set-member queries on top of the DMS buffer request handler. The prepared query first
 * tries to build nested reference keys from the resolved joins. When that succeeds, join data is
 * selected from the set-member buffer into those keys, the buffer is disposed, and the keys are
 * post-processed with a fresh request cache. Otherwise a raw result buffer is loaded from the
 * query, its pointer is written out through hResultSet, and it is converted into container data.
 * The protected overload follows the first path without post-processing.
 */
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECOM;
using Bentley.ECOM.ProjectWiseProvider;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

using Bentley.EC.Persistence.Query;

using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;

using Bentley.EC.Persistence;

namespace DMSServerExtension
{
    [ECExtension]
    public partial class SetMemberRequestHandler : DmsBufferRequestHandler
    {
        public SetMemberRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria, 21)
        {
        }

        unsafe protected override ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount, _DMSBUFFER** hResultSet)
        {
            IExtendedParameters requestCache = ExtendedParameters.Create();

            DmsSetMemberBuffer setMemberBuffer = null;
            ArrayListDataSupplier refKeys = GetNestedReferenceKeys(whereCriteria, pResolvedJoins, ref setMemberBuffer);

            // Disposes setMemberBuffer whenever refKeys is non-null, relying on
            // GetNestedReferenceKeys having set the buffer in that case.
            if (null != refKeys)
            {
                SelectJoinData(whereCriteria, setMemberBuffer, refKeys, requestCache);
                setMemberBuffer.Dispose();
            }

            if (null != refKeys)
            {
                // The buffer was already destroyed
                return ProcessResults(refKeys, requestCache);
            }

            // Runs only when no nested reference keys were found. The caller receives the raw
            // buffer through hResultSet as well as the converted container.
            _DMSBUFFER* pResultBuffer = LoadSetMemberBufferFromQuery(whereCriteria, pResolvedJoins);
            *hResultSet = pResultBuffer;
            return BufferToContainerData(whereCriteria, pResultBuffer, ref pTotalCount);
        }


        /// <summary>
        /// Returns null when no nested reference keys exist. Otherwise it returns the keys with
        /// join data selected from the set-member buffer, which is disposed before returning.
        /// </summary>
        protected ArrayListDataSupplier LoadSetMemberBufferFromQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, IExtendedParameters requestCache)
        {
            DmsSetMemberBuffer setMemberBuffer = null;
            ArrayListDataSupplier refKeys = GetNestedReferenceKeys(whereCriteria, pResolvedJoins, ref setMemberBuffer);
            if (null == refKeys)
            {
                return null;
            }

            SelectJoinData(whereCriteria, setMemberBuffer, refKeys, requestCache);
            setMemberBuffer.Dispose();

            return refKeys;
        }
    }

}
