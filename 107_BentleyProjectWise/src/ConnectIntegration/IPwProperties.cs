using System.Globalization;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Properties of the hosting DMS client that the UI needs (implemented by the host side, PwProperties).
    /// </summary>
    public interface IPwProperties
    {
        /// <summary>
        /// The product id that the CONNECTION client is told.
        /// </summary>
        int GprProductId { get; }

        /// <summary>
        /// The culture in which the DMS client runs.
        /// </summary>
        CultureInfo CultureInfo { get; }
    }
}
