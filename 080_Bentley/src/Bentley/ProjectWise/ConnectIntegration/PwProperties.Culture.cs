using System.Globalization;

namespace Bentley.ProjectWise.ConnectIntegration
{
    partial class PwProperties
    {
        /// <summary>
        /// The culture in which the DMS client runs.
        /// </summary>
        public virtual CultureInfo CultureInfo
        {
            get { return new CultureInfo(Module1.aaApi_GetWinCultureCode()); }
        }
    }
}
