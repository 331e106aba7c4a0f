using System;

using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    /// <summary>
    /// Creates instances of a class that is used to request security tokens issued by an STS using account/token pair as evidence.
    /// This abstraction allows to centralize all security token source instances in a single place and isolate the code from the 
    /// source that produces security tokens.
    /// </summary>
    public interface ISecurityTokenProviderFactory
        {
        /// <summary>
        /// Gets an instance of a client class that requests tokens from a specified STS using account/token as evidence.
        /// </summary>
        /// <param name="sts">Fully qualified address of a Security Token Service</param>
        /// <param name="account">Account name for authentication</param>
        /// <param name="accountToken">Account evidence for authentication</param>
        /// <returns>Client that is able to request security tokens</returns>
        ISecurityTokenProvider GetSecurityTokenProvider (Uri sts, string account, string accountToken);
        }
    }
