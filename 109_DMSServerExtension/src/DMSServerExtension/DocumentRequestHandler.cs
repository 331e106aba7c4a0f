/*
 * Answers query requests for a document class on top of the DMS buffer request handler. Simple
 * queries are declined when the request is applied to the result of a related search. Document
 * searches and saved-query loads each produce a find buffer. The results are copied out of that
 * buffer and then the buffer is disposed. Template requests get a single unsaved document instance
 * with a generated name and description, whose join data is then filled from a template buffer for
 * the parent folder.
 */
using System;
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
    public partial class DocumentRequestHandler : DmsBufferRequestHandler
    {
        public DocumentRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria, 7)
        {
        }

        protected override ArrayListDataSupplier ExecuteSimpleQuery(WhereCriteria whereCriteria)
        {
            // if the search should be applied to the result of a related search then don't support anything in this handler
            if (0 != (m_requestData.Modifiers & (RequestModifier.AtClosure | RequestModifier.Recursively | RequestModifier.SemiEager)))
            {
                return null;
            }

            return base.ExecuteSimpleQuery(whereCriteria);
        }

        /// <summary>
        /// Returns null in two cases: when the select criteria asks for related instances through
        /// SQueryDocuments or CustomFolderDocuments, or when the search produces no buffer.
        /// pTotalCount is passed by reference straight into the search.
        /// </summary>
        protected ArrayListDataSupplier ExecuteDocumentQuery(WhereCriteria whereCriteria, ref int pTotalCount, IExtendedParameters requestCache)
        {
            if (null != m_selectCriteria)
            {
                // The loop returns at the first matching relationship. Names are compared with
                // string.Equals, which is an exact, case-sensitive match.
                for (int ii = 0; (ii < m_selectCriteria.SelectedRelatedInstances.Count); ii++)
                {
                    RelatedInstanceSelectCriteria relatedInstanceSelectCriteria = m_selectCriteria.SelectedRelatedInstances[ii];
                    if (relatedInstanceSelectCriteria.RelatedClassSpecifier.RelationshipClass.Name.Equals("SQueryDocuments") ||
                        relatedInstanceSelectCriteria.RelatedClassSpecifier.RelationshipClass.Name.Equals("CustomFolderDocuments"))
                    {
                        return null;
                    }
                }
            }

            DmsFindDocBuffer docFind = ExecuteDocumentSearch(whereCriteria, ref pTotalCount, requestCache);
            if (null == docFind)
            {
                return null;
            }

            // Results are read from the find buffer before Dispose, because the buffer is not used
            // after it is released.
            ArrayListDataSupplier results = docFind.GetResults();
            docFind.Dispose();

            return results;
        }

        /// <summary>
        /// The parent folder ID stays 0 when no DocumentParent join was resolved. The instance ID
        /// is the parent ID followed by "_-1": for example parent 42 gives "42_-1", and no parent
        /// gives "0_-1".
        /// </summary>
        protected ArrayListDataSupplier PrepareDocumentTemplate(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> resolvedJoins)
        {
            ArrayListDataSupplier results = new ArrayListDataSupplier(1);
            IECInstance newInstance = m_classInfo.CreateInstance();
            int parentFolderID = 0;

            JoinRelationId keyParentLink = new JoinRelationId("DocumentParent", RelatedInstanceDirection.Forward);
            if (resolvedJoins.ContainsKey(keyParentLink))
            {
                parentFolderID = GetJoinInstanceID(resolvedJoins[keyParentLink]);
            }

            DmsDocumentTemplateBuffer templateBuffer = new DmsDocumentTemplateBuffer(m_dmsSession.Handle, parentFolderID);
            newInstance.InstanceId = string.Format("{0}_{1}", parentFolderID, "-1");

            // User would like to auto-generate the document name (if non-empty)
            string documentName = DmsUtility.Utilities.GenerateNewDocumentName(m_connection, parentFolderID.ToString());
            // When the name generator returns null, neither Name nor Description is set, but the
            // template instance is still returned.
            if (null != documentName)
            {
                newInstance.SetAsString("Name", documentName);

                // also generate a default description
                string documentDescription = DmsUtility.Utilities.GenerateNewDocumentDescription(m_connection, documentName);
                newInstance.SetAsString("Description", documentDescription);
            }

            // Mark the document as a template document so selecting join data for it will work appropriately
            newInstance.ExtendedDataValueSetter.Add("PWTemplateInstance", true);

            results.Add(newInstance);

            // The results container already holds the template instance when join data is selected
            // from the template buffer. No request cache is passed here.
            SelectJoinData(whereCriteria, templateBuffer, results, null);

            return results;
        }

        /// <summary>
        /// Returns null when the saved query yields no find buffer. The finally block disposes the
        /// buffer even if reading its results throws.
        /// </summary>
        protected ArrayListDataSupplier LoadDocumentsFromSavedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> resolvedJoins, ref int pTotalCount, IExtendedParameters requestCache)
        {
            DmsFindDocBuffer findBuffer = null;
            ArrayListDataSupplier docResults = null;

            try
            {
                findBuffer = LoadFromSavedQuery(whereCriteria, resolvedJoins, ref pTotalCount, requestCache);
                if (null != findBuffer)
                {
                    docResults = findBuffer.GetResults();
                }
            }
            finally
            {
                if (findBuffer != null)
                {
                    findBuffer.Dispose();
                }
            }

            return docResults;
        }

        /// <summary>
        /// Joins the values with commas into one list for an equals-list match; for example
        /// {"3","8"} becomes "3,8". The fixed true and null are forwarded to the fuller overload.
        /// </summary>
        private void AddJoinCriteria(DmsCriteriaBuffer criteriaBuf, int orGroupIndex, RelatedCriterion relatedCriterion, string[] values)
        {
            AddJoinCriteria(criteriaBuf, orGroupIndex, relatedCriterion, true, null, string.Join(",", values), DmsCriteriaType.V5EqualsListMatch /* setup an "=" condition */);
        }
    }
}
