namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// The properties sent with a PWDM-sanctioned HTTP error response.
    /// </summary>
    public static class PWDMErrorProperties
    {
        #region Constants

        /// <summary>
        /// Keys used for communicating details on PWDM-sanctioned HTTP error responses.
        /// </summary>

        /// <summary>
        /// ApplicationInsights logid.
        /// </summary>
        public const string LOG_ID = "logId";

        /// <summary>
        /// Type of the error in the pwdmError key.
        /// </summary>
        public const string PWDM_ERROR = "pwdmError";

        /// <summary>
        /// Additional data in the pwdmError key.
        /// </summary>
        public const string ADDITIONAL_DATA = "additionalData";

        #endregion Constants
    }
}
