/*
 * Handles audit-trail record queries on top of the buffer-based handler, passing it buffer number
 * 63. ExecutePreparedQuery fills a result buffer from the audit-trail loader, hands its handle
 * back through the pointer argument and converts its rows to instances with the base class. During
 * the base class's join step, the SelectSingleJoinData override adds a fallback for the
 * AuditTrailRecordUser relationship only: a removed-user lookup that is cached per user id for the
 * life of the handler.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;

namespace DMSServerExtension
{
    public partial class AuditTrailRequestHandler : DmsBufferRequestHandler
    {
        /// <summary>
        /// Maps a user id to the instance SelectRemovedUser found for it; a stored null marks an id
        /// already looked up with no result, so that id is not queried again.
        /// </summary>
        private Dictionary<int, IECInstance> m_deletedUsers;

        public AuditTrailRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria, 63)
        {
            m_deletedUsers = new Dictionary<int, IECInstance>();
        }

        unsafe protected override ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount, _DMSBUFFER** hResultSet)
        {
            Debug.Assert(m_classInfo.Name.Equals("DMSAuditTrailRecord"));
            _DMSBUFFER* hQueryResult;
            hQueryResult = LoadAuditTrailRecordBufferFromQuery(whereCriteria, pResolvedJoins);
            *hResultSet = hQueryResult;
            // The same buffer is both written to the caller's handle and wrapped for row
            // conversion, so the caller sees the buffer the returned instances came from.
            return BufferToContainerData(whereCriteria, new DmsBuffer(m_dmsSession.Handle, hQueryResult, false), ref pTotalCount);
        }

        protected override void SelectSingleJoinData(IRelationshipRequestHandler handler, RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria,
                                                     WhereCriteria whereCriteria, IDmsBuffer resultSet, int index, IECInstance resultInstance, IExtendedParameters requestCache)
        {
            ArrayListDataSupplier joinResult = handler.ExecuteQuery(resultSet, index, resultInstance);
            // A null or empty join result falls through to the deleted-user branch, whereas the
            // base version adds nothing in that case.
            if (null != joinResult && joinResult.Count > 0)
            {
                // Standard system join succeeded
                for (int i = 0; i < joinResult.Count; ++i)
                {
                    IECInstance joiningInstance = joinResult[i];
                    Guid uniqueRelName = System.Guid.NewGuid();
                    resultInstance.GetRelationshipInstances().Add(relatedClass.RelationshipClass, relatedClass.RelatedDirection, joiningInstance, uniqueRelName.ToString());
                }
            }
            else if (relatedClass.RelationshipClass.Name.Equals("AuditTrailRecordUser"))
            {
                // Look for a deleted user
                int userId = resultSet.GetNumericProperty(7, (uint)index);
                if (!m_deletedUsers.ContainsKey(userId))
                {
                    m_deletedUsers[userId] = SelectRemovedUser(relatedClass, userId);
                }
                IECInstance joiningInstance = m_deletedUsers[userId];
                if (null != joiningInstance)
                {
                    Guid uniqueRelName = System.Guid.NewGuid();
                    resultInstance.GetRelationshipInstances().Add(relatedClass.RelationshipClass, relatedClass.RelatedDirection, joiningInstance, uniqueRelName.ToString());
                }
            }

        }

    }
}
