/*
 * Serves ODS class and folder images by passing the connection and the class name or folder id
 * straight to ODSApi, without caching or a fallback image.
 */
using System.Drawing;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.Collections;
using DMSServerExtension;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    //-----------------------------------------------------------------------------------------------------
    // Friends: no one
    //-----------------------------------------------------------------------------------------------------
    class DirectOdsImageProvider : IOdsImageProvider
        {
        /// <summary>
        /// Whatever ODSApi returns, including null, goes back to the caller unchanged.
        /// </summary>
        Image IOdsImageProvider.GetClassImage(RepositoryConnection connection, string className, IExtendedParameters contextData)
            {
            return ODSApi.GetClassImage (connection, className);
            }

        Image IOdsImageProvider.GetFolderImage(RepositoryConnection connection, int folderId, IExtendedParameters contextData)
            {
            return ODSApi.GetFolderImage (connection, folderId);
            }
        }
    }
