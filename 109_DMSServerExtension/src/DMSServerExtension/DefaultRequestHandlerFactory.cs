/*
 * Chooses the request handler for EC queries. For a query request it asks
 * ClassCustomAttributeCache about the class: a buffer table id above 0 gets a
 * DmsBufferRequestHandler, otherwise a class flagged DMS_BUILTIN_CLASS gets a
 * BuiltinClassRequestHandler, and any other class yields null. A relationship request always gets
 * a RelationshipRequestHandler built from the unchanged arguments.
 */
using Bentley.Collections;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Extensibility;

namespace DMSServerExtension
    {
    [ECExtension]
    public class DefaultRequestHandlerFactory : IQueryRequestHandlerClassFactory, 
                                                IRelationshipRequestHandlerClassFactory
        {
        #region IRelationshipRequestHandlerClassFactory Members

        public virtual IRelationshipRequestHandler Create(QueryInformation requestParams, IECClass classInfo, RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria, WhereCriteria whereCriteria, IExtendedParameters requestCache)
            {
            return new RelationshipRequestHandler(requestParams, classInfo, relatedClass, selectCriteria, whereCriteria, requestCache);
            }

        #endregion

        #region IQueryRequestHandlerClassFactory Members

        public virtual IQueryRequestHandler Create(QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            {
            ClassCustomAttributeCache InfoCache = ClassCustomAttributeCache.GetCachedClass(classInfo);

            int bufferTableId = InfoCache.GetBufferId();
            // The buffer test comes first, so a class that is both buffer-backed and built-in gets
            // the buffer handler.
            if (bufferTableId > 0)
                return new DmsBufferRequestHandler (ref requestParams, classInfo, selectCriteria, bufferTableId);

            //Edit fields.  Take a 'local search' approach - fake an ECView
            if (InfoCache.IsBuiltin)
                return new BuiltinClassRequestHandler(ref requestParams, classInfo, selectCriteria);

            //If it's not a buffer, and not a builtin... no idea what we're talking about
            return null;
            }

        #endregion
        }
    }
