/*
 * Resolves the FolderBackground relationship for one result row. Only when the relationship is
 * followed in the reverse direction does it read an id from column 1 of the row. It then creates
 * one instance of the related class, fills it through FillMapDefinitionInstance and returns it as
 * a one-element list. Any other relationship, the forward direction or a failed fill gives null.
 */
using System;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using DMSServerExtension;
using Bentley.EC.Persistence.Query;


namespace DMSSpatialServerExtension
    {
    public partial class FolderBackgroundHandler: RelationshipRequestHandler
        {
        public FolderBackgroundHandler (QueryInformation requestParams, IECClass classInfo, RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria, WhereCriteria whereCriteria, Bentley.Collections.IExtendedParameters requestCache)
            : base (requestParams, classInfo, relatedClass, selectCriteria, whereCriteria, requestCache)
            {
            }

        public override ArrayListDataSupplier ExecuteQuery (IDmsBuffer resultSet, int index, IECInstance resultInstance)
            {
            if (!this.m_relatedClass.RelationshipClass.Name.Equals ("FolderBackground"))
                {
                return null;
                }
            if (this.m_relatedClass.RelatedDirection == RelatedInstanceDirection.Forward)
                {
                return null;
                }
            // The row at index supplies the id; column 1 is the one FillMapDefinitionInstance
            // receives.
            int id = resultSet.GetNumericProperty (1, (uint)index);

            IECInstance instance = this.m_relatedClass.RelatedClass.CreateInstance();
            if (!FillMapDefinitionInstance(m_requestData.Connection, m_requestData.Schema, this.m_dmsSession.Handle, this.m_requestData.Modifiers, instance, id))
                {
                return null;
                }

            // Capacity 1, since a row maps to exactly one related instance.
            ArrayListDataSupplier list = new ArrayListDataSupplier(1);
            list.Add(instance);
            return list;
            }
        }
    }
