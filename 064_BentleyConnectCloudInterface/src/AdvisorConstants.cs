namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    ///     <para>Constants used by Project Advisor</para>
    /// </summary>
    public static class AdvisorConstants
    {
        #region Constants

        /// <summary>
        /// The date time format for UI display as MMM dd,yyyy
        /// </summary>
        public static string DateTimeFormatter2 = "MMM dd,yyyy";

        /// <summary>
        /// The total number of characters in the description of search result.
        /// </summary>
        public static int RestrictedDescriptionLength = 175;

        /// <summary>
        /// The total number of characters in the title of search result.
        /// </summary>
        public static int RestrictedTitleLength = 60;

        /// <summary>
        /// The "Fundamental" course level.
        /// </summary>
        public static string Fundamental = "Fundamental";

        /// <summary>
        /// The "Advanced" course level.
        /// </summary>
        public static string Advanced = "Advanced";

        /// <summary>
        /// The "Intermediate" course level.
        /// </summary>
        public static string Intermediate = "Intermediate";

        #endregion
    }
}
