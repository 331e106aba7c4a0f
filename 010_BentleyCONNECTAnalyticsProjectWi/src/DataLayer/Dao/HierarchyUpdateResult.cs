using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Utility class used to represent the result of an Update operation.
    /// </summary>
    public class HierarchyUpdateResult
    {
        /// <summary>Create a utility class used to represent the result of an Update operation.</summary>
        /// <param name="wasUpdated">true if the Update operation updated a value in the database.</param>
        /// <param name="wasInserted">true if the Update operation inserted a new record in the database.</param>
        /// <param name="wasSame">true if the Update operation did not change anything. No need to pass <paramref name="previousValue"/>.</param>
        /// <param name="previousValue">Must not be <c>null</c> when <paramref name="wasUpdated"/> or <paramref name="wasSame"/> are <c>true</c>.<br/>Specifies the previous value in the database.</param>
        public HierarchyUpdateResult(bool wasUpdated = false, bool wasInserted = false, bool wasSame = false, Guid? previousValue = null)
        {
            WasSame = wasSame;
            if (wasUpdated || wasSame)
            {
                if (previousValue == null)
                    throw new ArgumentNullException("previousValue");
            }
            if (wasInserted == false && wasUpdated == false && wasSame == false)
                throw new ArgumentException("wasUpdated & wasInserted & wasSame cannot all be false.");
            if (wasInserted)
            {
                if (wasUpdated || wasSame)
                    throw new ArgumentException("wasInserted may be 'true' only when wasInserted & wasSame are 'false'.");
            }

            PreviousValue = previousValue;
            WasInserted = wasInserted;
            WasUpdated = wasUpdated;
        }

        /// <summary>Indicates that the Update operation updated a value in the database.</summary>
        public bool WasUpdated { get; private set; }
        /// <summary>Indicates that the Update operation inserted a new record in the database.</summary>
        public bool WasInserted { get; private set; }
        /// <summary>Set when the Update operation did not change anything.</summary>
        public bool WasSame { get; private set; }
        /// <summary>Specifies the previous value in the database.</summary>
        public Guid? PreviousValue { get; private set; }
    }
}
