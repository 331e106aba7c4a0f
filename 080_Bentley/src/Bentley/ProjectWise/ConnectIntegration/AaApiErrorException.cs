using Bentley.Connect.Client.API.V1;
using System;
using System.Linq;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Exception to provide PW ProjectWise error data from Connect API calls.
    /// </summary>
    [Serializable]
    partial class AaApiErrorException : Exception
    {
        public unsafe static AaApiErrorException CreateFromLastError()
        {
            return new AaApiErrorException(Module1.aaApi_GetLastErrorId(), Module1.aaApi_GetLastErrorMessage(), Module1.aaApi_GetLastErrorDetail());
        }
    }
}
