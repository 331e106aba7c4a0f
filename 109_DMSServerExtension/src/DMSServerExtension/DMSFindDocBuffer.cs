/*
 * Collects the results of a document find query into an ArrayListDataSupplier and attaches related
 * instances requested through the select criteria. The constructor runs Init to reset query state,
 * then allocates three native pending structures and reserves row room in two of them, sized from
 * the query's LimitTo. GetResults and GetTotalCount both call EnsurePendingInstances before
 * reading the list. Join handlers are created once per relationship name and reused for later
 * results. Disposal releases the native structures once, guarded by m_disposed.
 */
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Schema;
using System.Collections.Generic;
using System;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.Collections;
using Bentley.ECOM.ProjectWiseProvider;

namespace DMSServerExtension
    {

    [ECExtension]
    public unsafe partial class DmsFindDocBuffer : IDmsBuffer, IDisposable
        {
        #region private members

        private DmsUtility.DMSSession   m_dmsSession;
        private RepositoryConnection    m_connection;
        private int[]                   m_docPropToColumn;
        private bool                    m_disposed;
        private bool                    m_initialized;
        private List<JoinedProperties>  m_joinedProperties;
        /// <summary>
        /// Handlers keyed by relationship class name, filled lazily by FillFindResultJoinData so
        /// each relationship gets one handler per buffer. A null handler is cached too and is then
        /// skipped on every later result.
        /// </summary>
        private Dictionary<string, IRelationshipRequestHandler>    m_relationshipHandlers;
        /// <summary>
        /// Allocated with new_delete.operator_new in the constructor and freed in
        /// DisposeUnmanagedObjects. Each starts with null data and zero size and capacity.
        /// </summary>
        private _FINDDOC_PENDING_COLUMNS*   m_pendingRowColumns;
        private _FINDDOC_PENDING_COLUMNS*   m_pendingRowOffsets;
        private _FINDDOC_PENDING_DATA*      m_pendingData;
        private SortedList<string, int> m_columnNamesToIds;

        private List<int>           m_dateTimeColumns;
        /// <summary>
        /// Column positions of known document properties; Init sets each one to -1 before any
        /// column is known.
        /// </summary>
        private int m_refMasterIdx;
        private int m_sateliteMasterIdx;
        private int m_redlineMasterIdx;
        private int m_isMasterIdx;
        private int m_nodeColumnIdx;
        private bool m_needsStatusColumn;
        private int m_dmsStatusColumnIdx;
        private int m_documentIdIndex;
        private int m_documentGuidIndex;
        private int m_projectIdIndex;
        private int m_redlinedItemColumnIdx;
        private int m_projectCodeColumnIndex;
        private int m_fileNameColumnIndex;
        private int m_versionColumnIndex;
        private int m_flagsIndex;
        private int m_flatSetId;
        private int m_originalGuidIndex;
        private int m_outToMeIndex;
        private int m_outToUserIndex;
        private int m_fileSizeColumnIdx;
        /// <summary>
        /// Set by SetError and cleared to 0 and null by ResetError or Init.
        /// </summary>
        private int m_errorId;
        private string m_errorText;
        #endregion
        #region query members

        // Private data members for the data mappings
        private ArrayListDataSupplier        m_resultList;
        /// <summary>
        /// GetTotalCount adds this to the list count, so the total covers rows counted here as well
        /// as the listed ones.
        /// </summary>
        private int                    m_skipped;
        /// <summary>
        /// GetCount reports 1 while this is non-null and 0 otherwise; Init sets it to null.
        /// </summary>
        private _FINDDOC_RESULT*       m_result;
        /// <summary>
        /// Starts equal to collectGuids in Init and can be changed afterwards through
        /// SetCheckForDuplicates.
        /// </summary>
        private bool                   m_checkDuplicates;

        /// <summary>
        /// Supplied by SetCancelFlag and stored as given; Init does not reset it.
        /// </summary>
        private int* m_pCancel;
        private IECClass                       m_classInfo;
        private SelectCriteria           m_selectCriteria;
        private WhereCriteria            m_whereCriteria;
        IExtendedParameters                    m_requestCache;
        QueryInformation            m_requestData;

        private bool               m_collectGuids;
        #endregion

        #region Constructor/Destructor

        public DmsFindDocBuffer ( ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria, WhereCriteria whereCriteria, IExtendedParameters requestCache, bool collectGuids )
            {
            // Init runs first so the request data, connection and session are in place before the
            // native allocations.
            Init(ref requestParams, classInfo, selectCriteria, whereCriteria, requestCache, collectGuids);   
            // Each structure is initialized only when its allocation is non-null, so a failed
            // allocation leaves the field null. DisposeUnmanagedObjects checks for that case.
            _FINDDOC_PENDING_COLUMNS* pendingRow = (_FINDDOC_PENDING_COLUMNS*)new_delete.operator_new( (uint)sizeof(_FINDDOC_PENDING_COLUMNS) );
            if ( null != pendingRow )
                {
                pendingRow->pData = null;
                pendingRow->dwSize = 0;
                pendingRow->dwCapacity = 0;
                }
            m_pendingRowColumns = pendingRow;

            _FINDDOC_PENDING_COLUMNS* pendingOffsets = (_FINDDOC_PENDING_COLUMNS*)new_delete.operator_new( (uint)sizeof(_FINDDOC_PENDING_COLUMNS) );
            if ( null != pendingOffsets )
                {
                pendingOffsets->pData = null;
                pendingOffsets->dwSize = 0;
                pendingOffsets->dwCapacity = 0;
                }
            m_pendingRowOffsets = pendingOffsets;

            _FINDDOC_PENDING_DATA* pendingData = (_FINDDOC_PENDING_DATA*)new_delete.operator_new( (uint)sizeof(_FINDDOC_PENDING_DATA) );
            if ( null != pendingData )
                {
                pendingData->pData = null;
                pendingData->dwSize = 0;
                pendingData->dwCapacity = 0;
                }
            m_pendingData = pendingData;

            // Reservation is half of LimitTo when a limit is set, otherwise 100. For example,
            // LimitTo 500 reserves 250 rows in both the column and offset structures, and LimitTo
            // 1 reserves 0. The data structure gets no reservation here.
            int reserveSize;
            if (0 < requestParams.LimitTo)
                reserveSize = (requestParams.LimitTo / 2);
            else
                reserveSize = 100;
            ReservePendingRows(m_pendingRowColumns, (uint)reserveSize);
            ReservePendingRows(m_pendingRowOffsets, (uint)reserveSize);
            }

        /// <summary>
        /// Resets all managed query state and error state, but leaves the native pending structures
        /// and m_pCancel untouched, so calling it again keeps their contents.
        /// </summary>
        public void Init(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria, WhereCriteria whereCriteria, IExtendedParameters requestCache, bool collectGuids)
        {
            m_requestData = requestParams;
            m_connection = requestParams.Connection;
            m_dmsSession = DMSRepositoryProvider.GetDMSSession(m_connection, true);
            m_disposed = false;
            m_docPropToColumn = null;
            m_joinedProperties = new List<JoinedProperties>();
            m_relationshipHandlers = new Dictionary<string, IRelationshipRequestHandler>();
            m_columnNamesToIds = new SortedList<string, int>();
            m_dateTimeColumns = new List<int>();
            m_refMasterIdx = -1;
            m_sateliteMasterIdx = -1;
            m_redlineMasterIdx = -1;
            m_isMasterIdx = -1;
            m_nodeColumnIdx = -1;
            m_needsStatusColumn = false;
            m_dmsStatusColumnIdx = -1;
            m_documentIdIndex = -1;
            m_documentGuidIndex = -1;
            m_projectIdIndex = -1;
            m_redlinedItemColumnIdx = -1;
            m_projectCodeColumnIndex = -1;
            m_originalGuidIndex = -1;
            m_fileNameColumnIndex = -1;
            m_versionColumnIndex = -1;
            m_flagsIndex = -1;
            m_flatSetId = -1;
            m_outToMeIndex = -1;
            m_outToUserIndex = -1;
            m_fileSizeColumnIdx = -1;
            m_resultList = new ArrayListDataSupplier();
            m_result = null;
            // Duplicate checking and GUID collection both start from the same collectGuids value.
            m_checkDuplicates = collectGuids;

            m_skipped = 0;
            m_classInfo = classInfo;
            m_selectCriteria = selectCriteria;
            m_whereCriteria = whereCriteria;
            m_errorId = 0;
            m_errorText = null;
            m_requestCache = requestCache;
            m_collectGuids = collectGuids;
        }
        
        public virtual _DMSBUFFER* GetBuffer()
            {
            return null;
            }

        public virtual uint GetCount()
            {
            return null!=m_result ? 1u : 0u;
            }

        public void SetError(int status, string errorText)
            {
            m_errorId = status;
            m_errorText = errorText;
            }

        public void ResetError()
            {
            m_errorId = 0;
            m_errorText = null;
            }

        public int GetErrorId()
            {
            return m_errorId;
            }

        public string GetErrorText()
            {
            return m_errorText;
            }
        /// <summary>
        /// Example: 40 listed results and 3 skipped give 43.
        /// </summary>
        public int GetTotalCount()
            {
            EnsurePendingInstances();
            return m_resultList.Count + m_skipped;
            }
        public void SetCancelFlag(int* pCancel)
            {
            m_pCancel = pCancel;
            }

        public void SetCheckForDuplicates(bool check)
            {
            m_checkDuplicates = check;
            }
        public ArrayListDataSupplier GetResults()
            {
            EnsurePendingInstances();
            return m_resultList;
            }

        public void FillFindResultJoinData(IECClass classInfo, _FINDDOC_RESULT* result, IECInstance resultInstance, IExtendedParameters requestCache)
            {
            // See if the user requested a join
            if ( null!=m_selectCriteria)
                {
                for ( int nIndex=0; nIndex < m_selectCriteria.SelectedRelatedInstances.Count; nIndex++ )
                    {
                    RelatedInstanceSelectCriteria joinClassSelectCriteria = m_selectCriteria.SelectedRelatedInstances[nIndex];
                    IECRelationshipClass relClass = joinClassSelectCriteria.RelatedClassSpecifier.RelationshipClass;

                    // Filter out relationships we handle automatically.
                    if (  !relClass.Name.Equals( "DocumentEnvironment" ) 
                            && !relClass.Name.Equals( "DocumentParent" )
                            && !relClass.Name.Equals( "DocumentFileProperties" ) )
                        {

                        // joinCriteria is null when there is no where criteria or no
                        // RelatedCriterion for this relationship class.
                        WhereCriteria joinCriteria = GetRelatedCriteria( relClass, m_whereCriteria );
                        IRelationshipRequestHandler joinConnectivityHandler = null;

                        // A handler is built only on the first use of a relationship name, using
                        // the request data passed by ref.
                        if ( !m_relationshipHandlers.TryGetValue( relClass.Name, out joinConnectivityHandler ) )
                            {
                            joinConnectivityHandler = DmsObjectClassFactory.GetInstance().CreateRelationshipRequestHandler( ref m_requestData,
                                joinClassSelectCriteria.RelatedClassSpecifier, classInfo,
                                joinClassSelectCriteria, joinCriteria, requestCache );

                            m_relationshipHandlers.Add( relClass.Name, joinConnectivityHandler );
                            }

                        if ( null!=joinConnectivityHandler )
                            {
                            SelectSingleJoinData( joinConnectivityHandler, 
                                                  joinClassSelectCriteria.RelatedClassSpecifier, 
                                                  joinClassSelectCriteria, 
                                                  joinCriteria,
                                                  this,
                                                  0,
                                                  resultInstance,
                                                  requestCache,
                                                  classInfo );
                            }
                        }
                    }
                }

            // Get all the joined property columns
            FillJoinData(result, resultInstance, requestCache);
            }

        public void SelectSingleJoinData(IRelationshipRequestHandler handler, 
            RelatedClassSpecifier relatedClass,
            SelectCriteria selectCriteria, 
            WhereCriteria whereCriteria,
            IDmsBuffer resultSet,
            int index, 
            IECInstance resultInstance, 
            IExtendedParameters requestCache,
            IECClass classInfo)
            {
            // A null result from the handler adds nothing to resultInstance.
            ArrayListDataSupplier joinResults = handler.ExecuteQuery(resultSet, index, resultInstance);
            if (null != joinResults)
                {
                for (int x = 0; x < joinResults.Count; x++)
                    {
                    IECInstance joinedInstance = joinResults[x];
                    // Every joined instance gets a freshly generated GUID string as its
                    // relationship instance id, with class and direction taken from relatedClass.
                    Guid relInstanceId = Guid.NewGuid();
                    resultInstance.GetRelationshipInstances().Add(relatedClass.RelationshipClass, relatedClass.RelatedDirection, joinedInstance, relInstanceId.ToString());
                    }
                }
            }

        public static WhereCriteria GetRelatedCriteria(IECRelationshipClass relClass, WhereCriteria whereCriteria)
            {
            if (null == whereCriteria)
                return null;

            for ( int i=0; i<whereCriteria.Count; i++)
                {
                WhereCriterion criterion = whereCriteria[i];
                // Returns the first match in list order. GetType().Equals matches only the exact
                // RelatedCriterion type, not types derived from it.
                if ( criterion.GetType().Equals( typeof(RelatedCriterion) ) )
                    {
                    RelatedCriterion relatedCrit = (criterion as RelatedCriterion);
                    if ( relatedCrit.RelatedClassSpecifier.RelationshipClass.Equals( relClass ) )
                        return relatedCrit.RelatedWhereCriteria;
                    }
                }
           
            return null;
            }
        #endregion

        #region IDisposable Implementation

        protected virtual void Dispose(bool disposing)
            {
            DisposeUnmanagedObjects();
            }
        /// <summary>
        /// For each structure, the data block is freed before the structure itself, and size and
        /// capacity are zeroed in between. m_disposed makes any second call do nothing.
        /// </summary>
        void DisposeUnmanagedObjects()
            {
            if ( false==m_disposed )
            {
            _FINDDOC_PENDING_COLUMNS *pendingColumns = this.m_pendingRowColumns;
            if ( null != pendingColumns )
                {
                if ( null != pendingColumns->pData )
                    new_delete.operator_delete( pendingColumns->pData );
                pendingColumns->pData = null;
                pendingColumns->dwSize = 0;
                pendingColumns->dwCapacity = 0;
                new_delete.operator_delete( pendingColumns);
                }
            _FINDDOC_PENDING_COLUMNS *pendingOffsets = this.m_pendingRowOffsets;
            if ( null != pendingOffsets )
                {
                if ( null != pendingOffsets->pData )
                    new_delete.operator_delete( pendingOffsets->pData );
                pendingOffsets->pData = null;
                pendingOffsets->dwSize = 0;
                pendingOffsets->dwCapacity = 0;
                new_delete.operator_delete( pendingOffsets);
                }
            _FINDDOC_PENDING_DATA *pendingData = this.m_pendingData;
            if ( null != pendingData )
                {
                if ( null != pendingData->pData )
                    new_delete.operator_delete( pendingData->pData );
                pendingData->pData = null;
                pendingData->dwSize = 0;
                pendingData->dwCapacity = 0;
                new_delete.operator_delete( pendingData);
                }
            m_disposed = true;
            }

        }

        public void Dispose()
            {
            Dispose( true );
            GC.SuppressFinalize( this );
            }
        #endregion
        }


    }
