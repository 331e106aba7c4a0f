/*
 * Rewrites a where clause written against saved searches into one that runs over documents in the
 * saved-query folder, and looks up that folder. The recursive converter walks the criteria in
 * order. It maps ID to DocGuid, keeps Name and Description, and turns extracted instance IDs into
 * DocGuid tests. For each run of criteria not pinned by a DocGuid equality, it ANDs in a ProjectID
 * test for the folder. The folder id is read from the numeric setting SavedQueryParentSetting and
 * cached in m_seachFolder once a positive value has been read.
 */
using System;
using System.Linq;

using DmsUtility;
using DocGuid = System.Guid;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using ECSchema = Bentley.ECObjects.Schema.ECSchema;
using ECProperty = Bentley.ECObjects.Schema.ECProperty;
using ECClass = Bentley.ECObjects.Schema.ECClass;
using Bentley.Logging;
using System.Runtime.InteropServices;

#pragma warning disable 618 // disable obsolete warning

namespace DMSServerExtension
{
    using DocGuidC = TRANSMITTEDGUID;


    /// <summary>
    /// The OdsSearchRequestHandler is a specialization of a DefaultRequestHandler for handling 
    ///   queries on saved searches that are backed by ODS stored queries (SearchV8i or Structured)
    /// </summary>
    /// <remarks>
    /// See the decription for the <see cref="StoredSearchRequestHandler"/> for more information
    /// </remarks>
    public partial class OdsSearchRequestHandler : DefaultRequestHandler
    {
        // user setting holding the folder in which saved queries are stored
        private const int SavedQueryParentSetting = 123;

        /// <summary>
        /// Zero or less means no positive folder id has been read yet, so the setting is read again
        /// on the next lookup.
        /// </summary>
        private int m_seachFolder;

        public OdsSearchRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria)
        {
        }

        ///<summary>
        /// Converts a saved search WhereCriteria's to a query WhereCriteria that can be run against the document search folder.
        ///</summary>
        ///<param name="whereCriteria"></param>
        ///<returns></returns>
        private WhereCriteria convertSavedSearchCriteriaToDocCriteria(WhereCriteria whereCriteria)
        {
            if (null == whereCriteria)
            {
                return null;
            }

            var newCriteria = new WhereCriteria();

            // Holds the last original index whose AND-run needs no folder filter. It starts at -2
            // so that index 0 never counts as continuing a handled run.
            int lastHandledIndex = -2;
            int startIndex = 0;
            while (startIndex < whereCriteria.Count)
            {
                // At an OR or other non-AND boundary, an unhandled preceding run is closed by
                // ANDing in the folder test. For example, Name=a OR Name=b becomes Name=a AND
                // folder OR Name=b, and the tail check adds AND folder at the end.
                if (startIndex > 0
                    &&
                    lastHandledIndex + 1 < startIndex
                    &&
                    LogicalOperator.And != whereCriteria.GetLogicalOperatorBefore(startIndex))
                {
                    newCriteria.Add(makeSearchFolderExpression());
                    newCriteria.SetLogicalOperatorBefore(newCriteria.Count - 1, LogicalOperator.And);
                    lastHandledIndex = startIndex - 1;
                }
                else
                {
                    // Moving along an AND chain from a handled criterion carries the handled mark
                    // forward. Then a later criterion joined by AND does not trigger another
                    // folder test.
                    int nextIndex = lastHandledIndex + 1;
                    if (nextIndex == startIndex && LogicalOperator.And == whereCriteria.GetLogicalOperatorBefore(startIndex))
                    {
                        lastHandledIndex = nextIndex;
                    }
                }

                WhereCriterion currCriterion = whereCriteria[startIndex];

                // A nested group is converted on its own, so it gets its own folder tests, and the
                // whole group counts as handled here.
                WhereCriteria nestedCriteria = currCriterion as WhereCriteria;
                if (null != nestedCriteria)
                {
                    WhereCriteria currNewCriterion = convertSavedSearchCriteriaToDocCriteria(nestedCriteria);
                    newCriteria.Add(currNewCriterion);
                    if (startIndex > 0)
                    {
                        newCriteria.SetLogicalOperatorBefore(newCriteria.Count - 1, whereCriteria.GetLogicalOperatorBefore(startIndex));
                    }
                    lastHandledIndex = startIndex;
                }
                else
                {
                    // check for Instance ID property and contained ID lists..
                    String[] currIds = ExtractInstanceIdsFromExpression(whereCriteria[startIndex]);
                    // A non-null result is treated as the document GUIDs. One id becomes a DocGuid
                    // equality and several become a DocGuid list expression.
                    if (null != currIds)
                    {
                        Expression docGuidExpression = 1 == currIds.Length
                            ? new Expression(RelationalOperator.EQ, "DocGuid", currIds[0])
                            : new Expression("DocGuid", currIds);
                        newCriteria.Add(docGuidExpression);
                        if (startIndex > 0)
                        {
                            newCriteria.SetLogicalOperatorBefore(newCriteria.Count - 1, whereCriteria.GetLogicalOperatorBefore(startIndex));
                        }
                        lastHandledIndex = startIndex;
                    }
                    else
                    {
                        Expression expression = whereCriteria[startIndex] as Expression;
                        if (null == expression)
                        {
                            throw new Exception("Unrecognized query expression");
                        }

                        string propertyName;
                        // Only ID, Name and Description are accepted. Any other left side raises
                        // an ArgumentException.
                        if (expression.LeftSideString == "ID")
                        {
                            propertyName = "DocGuid";
                        }
                        else if (expression.LeftSideString == "Name")
                        {
                            propertyName = "Name";
                        }
                        else if (expression.LeftSideString == "Description")
                        {
                            propertyName = "Description";
                        }
                        else
                        {
                            throw new ArgumentException("selectCriteria");
                        }

                        Expression searchFolderExpression;
                        // A string right side keeps the original operator. Any other right side is
                        // cast to string[] and becomes a list expression, and the cast throws for
                        // other types.
                        if (expression.RightSide.GetType() == typeof(string))
                        {
                            searchFolderExpression = new Expression(expression.Operator, propertyName, (string)expression.RightSide);
                        }
                        else
                        {
                            searchFolderExpression = new Expression(propertyName, (string[])expression.RightSide);
                        }

                        newCriteria.Add(searchFolderExpression);
                        if (startIndex > 0)
                        {
                            newCriteria.SetLogicalOperatorBefore(newCriteria.Count - 1, whereCriteria.GetLogicalOperatorBefore(startIndex));
                        }

                        // Only a DocGuid equality marks the criterion as handled. A Name or
                        // Description test, or a DocGuid test with another operator, still needs
                        // the folder restriction.
                        if (("DocGuid" == propertyName)
                            &&
                            ((RelationalOperator.EQ == searchFolderExpression.Operator) || (RelationalOperator.Equal == searchFolderExpression.Operator)))
                        {
                            lastHandledIndex = startIndex;
                        }
                    }
                }

                ++startIndex;
            }

            // Closes the trailing run. When nothing was handled, or when the last handled index
            // comes before the end, a folder test is appended.
            if (lastHandledIndex + 1 < whereCriteria.Count)
            {
                newCriteria.Add(makeSearchFolderExpression());
                // When the folder test is the only criterion (for example, the input was empty),
                // no logical operator is set before it.
                if (newCriteria.Count > 1)
                {
                    newCriteria.SetLogicalOperatorBefore(newCriteria.Count - 1, LogicalOperator.And);
                }
            }

            return newCriteria;
        }

        /// <summary>
        /// Returns the cached folder id when it is positive. Otherwise it reads the setting, caches
        /// the value even when it is not positive, and throws if the folder was not found.
        /// </summary>
        private int lookupSearchFolder()
        {
            int iResult = m_seachFolder;
            if (0 < iResult)
            {
                return iResult;
            }

            int result = ODSApi.aaApi_GetNumericSetting(SavedQueryParentSetting);
            this.m_seachFolder = result;
            if (0 >= result)
            {
                throw new Exception("ods search folder not found");
            }
            return result;
        }

        /// <summary>
        /// Creates the expression used to restrict elements to just those in the saved search folder
        /// </summary>
        /// <returns></returns>
        private Expression makeSearchFolderExpression()
        {
            // This repeats the cache-or-read logic of lookupSearchFolder inline, with the same
            // caching and the same failure when the value is zero or negative.
            int iParent = m_seachFolder;
            int result;
            if (0 < iParent)
            {
                result = iParent;
            }
            else
            {
                int searchFolder = ODSApi.aaApi_GetNumericSetting(SavedQueryParentSetting);
                this.m_seachFolder = searchFolder;
                if (0 >= searchFolder)
                {
                    throw new Exception( "ods search folder not found");
                }
                result = searchFolder;
            }

            // The folder id is compared as a string against ProjectID. For example, folder 42
            // gives ProjectID EQ "42".
            return new Expression(RelationalOperator.EQ, "ProjectID", result.ToString());
        }
    }
}
