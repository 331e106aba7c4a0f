/*
 * Answers map-definition queries only when the where criteria join through FolderBackground in the
 * forward direction. It takes the joined instance id and, if that id is positive, creates one
 * instance of the queried class and fills it with
 * FolderBackgroundHandler.FillMapDefinitionInstance. The result is a one-element list. Every other
 * query (no joins, another join, a zero or negative id, or a failed fill) returns null, and
 * pTotalCount is never written.
 */
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using DMSServerExtension;
using Bentley.EC.Persistence;

namespace DMSSpatialServerExtension
    {
    public class MapDefinitionHandler : DefaultRequestHandler
        {
        public MapDefinitionHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria)
            {
            }

        protected override ArrayListDataSupplier ExecutePreparedQuery (WhereCriteria whereCriteria, ref int pTotalCount)
            {
            ArrayListDataSupplier list;
            var relatedClasses = ResolveJoins(whereCriteria);
            if ((null != relatedClasses) && (relatedClasses.Count > 0))
                {
                // The key has to match both the name and the direction produced by ResolveJoins; a
                // reverse join is not found here.
                var folderBkgJoin = new JoinRelationId ("FolderBackground", RelatedInstanceDirection.Forward);
                if (relatedClasses.ContainsKey(folderBkgJoin))
                    {
                    var id = DmsBufferRequestHandler.GetJoinInstanceID (relatedClasses[folderBkgJoin]);
                    // An id of zero or less means there is no usable joined instance, so the query
                    // falls through to null.
                    if (id > 0)
                        {
                        IECInstance instance = this.m_classInfo.CreateInstance();
                        if (!FolderBackgroundHandler.FillMapDefinitionInstance(m_requestData.Connection, m_requestData.Schema, this.m_dmsSession.Handle, this.m_requestData.Modifiers, instance, id))
                            {
                            return null;
                            }
                        list = new ArrayListDataSupplier(1);
                        list.Add(instance);
                        return list;
                        }
                    }
                }
            return null;
            }
        }
    }
