/*
 * Implements IPwProperties, returning the fixed GPR product id 2546 on every read.
 */
using Bentley.Connect.Client.API.V1;
using msclr;

namespace Bentley.ProjectWise.ConnectIntegration
{
    partial class PwProperties : IPwProperties
    {
        public virtual int GprProductId
        {
            get { return 2546; }
        }
    }
}
