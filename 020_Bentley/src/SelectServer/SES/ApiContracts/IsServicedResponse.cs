namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Represents the response from the ultimatesBasic IsServiced API endpoint
    /// </summary>
    public class IsServicedResponse
    {
        /// <summary>
        /// IsServiced
        /// </summary>
        public bool IsServiced { get; set; }
    }
}
