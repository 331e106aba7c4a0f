/*
 * Walks a WhereCriteria as a non-generic IEnumerator, one leaf criterion at a time, expanding
 * nested groups in odometer fashion. An OR inside a group starts a new branch and is counted by
 * OrGroupIndex. Example with top level [A, G] and G = [B OR C]: MoveNext yields A, then B (branch
 * 0), then A, then C (branch 1), then false. The constructor calls Reset, so a new instance is
 * ready for MoveNext.
 */
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Schema.System;
using Bentley.Collections;
using Bentley.Collections.Iteration;
using Bentley.ECObjects.IO;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.ECObjects.Schema.Class;
using Bentley.ECObjects.Instance;
using System;
using System.Linq;
using Bentley.ECSystem;


namespace Bentley.ECOM.ProjectWiseProvider
    {
    public class WhereCriteriaEnumerator : IEnumerator
        {
        #region Private Variables

        WhereCriteria m_whereCriteria;

        /// <summary>
        /// Holds one slot per stack level: the element position reached inside that level's item.
        /// It matters only when the item is a nested group.
        /// </summary>
        List<int> m_criteriaIndices = new List<int>();

        /// <summary>
        /// Holds the visited top-level items, newest on top; Current reads only the top.
        /// </summary>
        Stack<WhereCriterion> m_currentCriterion = new Stack<WhereCriterion>();

        int m_criterionIndex;

        int m_orGroupIndex;
        #endregion


        public WhereCriteriaEnumerator(WhereCriteria whereCriteria)
            {
            m_whereCriteria = whereCriteria;
            Reset();
            }

        public bool MoveNext()
            {
            // Backtracking starts only once the last top-level item is on the stack. Items are
            // popped from the end until a nested group with a further element is found.
            if (m_whereCriteria.Count == m_criterionIndex + 1)
                {
                while (m_criterionIndex >= 0)
                    {
                    int criteriaListIndex = m_criteriaIndices[m_currentCriterion.Count - 1];
                    WhereCriterion c = m_currentCriterion.Pop();
                    if (c is WhereCriteria)
                        {
                        WhereCriteria whereCriteria = (WhereCriteria)c;
                        if (whereCriteria.Count > criteriaListIndex + 1)
                            {
                            m_criteriaIndices[m_currentCriterion.Count]++;
                            criteriaListIndex = m_criteriaIndices[m_currentCriterion.Count];

                            // if OR operator is next, break group
                            if (whereCriteria.Count != criteriaListIndex)
                                {
                                // An OR before the next element starts a new branch. The stack is
                                // cleared and the walk restarts at the first top-level item, while
                                // the saved group positions in m_criteriaIndices are kept.
                                if (LogicalOperator.Or == whereCriteria.GetLogicalOperatorBefore(criteriaListIndex))
                                    {
                                    m_orGroupIndex++;
                                    m_criterionIndex = -1;

                                    m_currentCriterion.Clear();
                                    return MoveNext();
                                    }
                                }
                            m_currentCriterion.Push(whereCriteria);
                            return true;
                            }
                        }
                    // A plain criterion or an exhausted group drops its slot, so a later push
                    // starts that level at element 0.
                    m_criteriaIndices.RemoveAt(m_currentCriterion.Count);
                    m_criterionIndex--;
                    }
                if (-1 == m_criterionIndex)
                    {
                    return false;
                    }
                }

            // A new stack level needs a slot. After an OR restart, the retained slots are reused
            // instead.
            if (m_criteriaIndices.Count <= m_currentCriterion.Count)
                {
                m_criteriaIndices.Add(0);
                }

            m_currentCriterion.Push(m_whereCriteria[++m_criterionIndex]);
            return true;
            }

        public void Reset()
            {
            m_criteriaIndices.Clear();
            m_currentCriterion.Clear();
            m_criterionIndex = -1;
            m_orGroupIndex = 0;
            }

        public object Current
            {
            get
                {
                WhereCriterion whereCriterion = m_currentCriterion.Peek();
                if (whereCriterion is WhereCriteria)
                    {
                    WhereCriteria whereCriteria = (WhereCriteria)whereCriterion;
                    whereCriterion = whereCriteria[m_criteriaIndices[m_currentCriterion.Count - 1]];
                    if (whereCriterion is WhereCriteria)
                        {
                        // Only one level of nesting is supported; a group inside a group is
                        // rejected.
                        throw new Bentley.Exceptions.ProgrammerException("Query not supported.");
                        }
                    return whereCriterion;
                    }
                else
                    return whereCriterion;
                }
            }

        public int OrGroupIndex
            {
            get
                {
                return m_orGroupIndex;
                }
            }
        }
    }
