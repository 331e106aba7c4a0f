/*
 * Wraps a System.Diagnostics.PerformanceCounter so that a counter which cannot be created, for
 * example because its category does not exist, does not break the caller. Every member checks for
 * a null inner counter. Reads then return neutral values, while writes, Increment and Decrement
 * log a debug message through PWModule.Logger instead of throwing.
 */
using System;
using System.Diagnostics;
using Bentley.Logging;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    public class PWPerformanceCounter
    {
        PerformanceCounter counter;
        string m_categoryName;
        string m_counterName;

        /// <summary>
        /// The names are stored before the counter is constructed, so later debug messages can name
        /// the counter even when construction failed. The failure is logged as an error and counter
        /// stays null.
        /// </summary>
        public PWPerformanceCounter (string categoryName, string counterName, bool readOnly)
        {
            try
            {
                m_categoryName = categoryName;
                m_counterName = counterName;
                counter = new PerformanceCounter (categoryName, counterName, readOnly);
            }
            catch (Exception e)
            {
                PWModule.Logger.message (SEVERITY.SEV_Error, string.Format ("Unable to create PerformanceCounter ('{0}', '{1}', {2})\r\n{3}", categoryName, counterName, readOnly, e.Message));
            }
        }

        public string MachineName
        {
            get
            {
                if (counter == null)
                {
                    return null;
                }
                return counter.MachineName;
            }
            set
            {
                if (counter != null)
                {
                    counter.MachineName = value;
                    return;
                }
                PWModule.Logger.message (SEVERITY.SEV_Debug, string.Format ("Unable to set 'MachineName' for counter '{0}/{1}'. Counter was not initialized.", m_categoryName, m_counterName));
            }
        }

        /// <summary>
        /// Reports true when there is no counter, which matches the fact that nothing can be
        /// written through it.
        /// </summary>
        public bool ReadOnly
        {
            get
            {
                if (counter == null)
                {
                    return true;
                }
                return counter.ReadOnly;
            }
            set
            {
                if (counter != null)
                {
                    counter.ReadOnly = value;
                    return;
                }
                PWModule.Logger.message (SEVERITY.SEV_Debug, string.Format ("Unable to set 'ReadOnly' for counter '{0}/{1}'. Counter was not initialized.", m_categoryName, m_counterName));
            }
        }

        /// <summary>
        /// Reads 0 when no counter exists, so 0 alone cannot tell an empty counter from a missing
        /// one.
        /// </summary>
        public long RawValue
        {
            get
            {
                if (counter == null)
                {
                    return 0;
                }
                return counter.RawValue;
            }
            set
            {
                if (counter != null)
                {
                    counter.RawValue = value;
                    return;
                }
                PWModule.Logger.message (SEVERITY.SEV_Debug, string.Format ("Unable to set 'RawValue' for counter '{0}/{1}'. Counter was not initialized.", m_categoryName, m_counterName));
            }
        }

        /// <summary>
        /// Returns the incremented value, or 0 without a counter. Decrement follows the same rule.
        /// </summary>
        public long Increment ()
        {
            long retVal = 0;
            if (counter != null)
            {
                retVal = counter.Increment ();
            }
            else
            {
                PWModule.Logger.message (SEVERITY.SEV_Debug, string.Format ("Unable to call 'Increment()' for counter '{0}/{1}'. Counter was not initialized.", m_categoryName, m_counterName));
            }
            return retVal;
        }

        public long Decrement ()
        {
            long retVal = 0;
            if (counter != null)
            {
                retVal = counter.Decrement ();
            }
            else
            {
                PWModule.Logger.message (SEVERITY.SEV_Debug, string.Format ("Unable to call 'Decrement()' for counter '{0}/{1}'. Counter was not initialized.", m_categoryName, m_counterName));
            }
            return retVal;
        }
    }
}
