using System.Runtime.Serialization;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Identifies the system that created an ActivationKey
    /// </summary>
    public enum KeySource
    {
        /// <summary>
        /// Entry added to SelectServer table by software
        /// </summary>
        [EnumMember(Value = "SS")]
        SelectServer = 0,

        /// <summary>
        /// Entry added to SES tables by software
        /// </summary>
        [EnumMember(Value = "SES")]
        SES = 1,

        /// <summary>
        /// Entry added to SES tables manually
        /// </summary>
        [EnumMember(Value = "Manual")]
        Manual = 2,

        /// <summary>
        /// Entry added to SES tables by LicenseXM
        /// </summary>
        [EnumMember(Value = "LicenseXM")]
        LicenseXM = 3
    }
}
