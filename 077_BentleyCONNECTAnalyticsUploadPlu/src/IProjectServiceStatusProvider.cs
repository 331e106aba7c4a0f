using Bentley.CONNECT.Analytics.UploadClient;
using System;

namespace Bentley.CONNECT.Analytics.UploadPluginCommon
    {
    /// <summary>
    /// Project service status provider interface.
    /// </summary>
    public interface IProjectServiceStatusProvider : IDisposable
        {
        /// <summary>
        /// Get the status of the specified project.
        /// </summary>
        /// <param name="context">
        /// May be enterpriseId or userProfileId or "(default asset)".
        /// </param>
        /// <param name="projectId">
        /// Specifies the project to get the status of.
        /// May be null (to refer to a user's default-asset project), 
        /// a GUID, a display URL, or an iModelHub ID.
        /// </param>
        /// <returns>
        /// The status of the specified project.
        /// </returns>
        ServiceStatus GetStatus(string context, string projectId);
        }
    /// <summary>
    /// Project service status provider factory.
    /// </summary>
    public interface IProjectServiceStatusProviderFactory
        {
        /// <summary>
        /// Create a provider for the specified CONNECT product.
        /// </summary>
        IProjectServiceStatusProvider CreateProvider(int productId);
        }
    }
