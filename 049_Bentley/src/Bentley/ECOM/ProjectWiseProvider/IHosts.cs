using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Repository;
using System;
using Bentley.ECOM.ProjectWiseProvider;
namespace Bentley.ECOM.ProjectWiseProvider
{
    ///<summary>
    ///Delegate that returns the image of an application
    ///</summary>
    ///<param name="applId"><see cref="int"/>Application ID</param>
    ///<returns>The application image</returns>
    public delegate System.Drawing.Image GetAppImageDel(int applId);

    ///<summary>
    ///Delegate that returns the image for a status.
    ///</summary>
    ///<param name="status"><see cref="String"/>An instance of <see cref="String"/>Status</param>
    ///<returns>The status image</returns>
    public delegate Bentley.EC.Presentation.Image.ECImage GetStatusIconDel(string status);

    /// <summary>
    /// Populates Information about the Folder Instances in ODS
    /// </summary>
    /// <param name="proNo">Project Number as an Integer</param>
    /// <param name="parentNo">Parent Project Number as an integer</param>
    /// <param name="isRichProject">Boolean get or set value</param>
    /// <param name="hasChildren">Boolean get or set value</param>
    /// <param name="name">Name of the Folder as a string</param>
    /// <param name="description">Description of Folder as a string</param>
    public delegate void FolderEnumDelegate(int proNo, int parentNo, bool isRichProject, bool hasChildren, string name, string description);

    /// <summary>
    /// Interface for IChildNodeEnumerator
    /// </summary>
    public interface IChildNodeEnumerator
    {
        /// <summary>
        /// Declare the EnumerateSubfolders method.
        /// </summary>
        /// <param name="parentProjectNo">The parent project number.<see cref="int"/></param>
        /// <param name="callback">The enumerator callback.<see cref="FolderEnumDelegate"/></param>
        void EnumerateSubfolders(int parentProjectNo, FolderEnumDelegate callback);


        /// <summary>
        /// Get the relevant nodes of the ODS Nodes
        /// </summary>
        /// <param name="pageSize">total pages for node</param>
        /// <param name="provider">The navigation provider.<see cref="Bentley.EC.Plugin.NavigationProvider"/></param>
        /// <returns><see cref="List{T}"/> of <see cref="Bentley.EC.Presentation.Navigation.NavNode"/></returns>
        System.Collections.Generic.List<Bentley.EC.Presentation.Navigation.NavNode> GetODSNodeChildNodes(int pageSize, Bentley.EC.Plugin.NavigationProvider provider);
    }

    /// <summary>
    /// Interface to get the Status Icon Delegate and App Image Delegate
    /// </summary>
    public interface IDmsImageProvider
    {
        /// <summary>
        /// Returns the GetStatusIconDel Delegate.
        /// </summary>
        /// <param name="connection"><see cref="RepositoryConnection"/>Connection to Repository</param>
        /// <param name="imageKey">Returns the key of the image instance.
        /// <see cref="Bentley.EC.Presentation.Image.ImageKey"/></param>
        /// <param name="contextData">Context Information for invocation
        /// <see cref="IExtendedParameters"/></param>
        /// <returns><see cref="GetStatusIconDel"/>Delegate to return the Status Image</returns>
        GetStatusIconDel MakeStatusIconDelegate(RepositoryConnection connection, Bentley.EC.Presentation.Image.ImageKey imageKey, IExtendedParameters contextData);

        /// <summary>
        /// Returns the GetAppImageDel Delegate.
        /// </summary>
        /// <param name="connection"><see cref="RepositoryConnection"/>Connection to Repository</param>
        /// <param name="imageKey">Returns the key of the image instance.
        /// <see cref="Bentley.EC.Presentation.Image.ImageKey"/></param>
        /// <param name="contextData">Extended context Information for invocation
        /// <see cref="IExtendedParameters "/></param>
        /// <returns><see cref="GetAppImageDel"/>Delegate to return the Application Image</returns>
        GetAppImageDel MakeAppIconDelegate(RepositoryConnection connection, Bentley.EC.Presentation.Image.ImageKey imageKey, IExtendedParameters contextData);

        /// <summary>
        /// Returns the Image from thumbnail
        /// </summary>
        /// <param name="connection">Connection to Repository <see cref="RepositoryConnection"/></param>
        /// <param name="imageKey">Returns key of image instance <see cref="Bentley.EC.Presentation.Image.ImageKey"/></param>
        /// <param name="contextData">Context Information for invocation see<see cref="IExtendedParameters"/></param>
        /// <returns>The thumbnail image</returns>
        Bentley.EC.Presentation.Image.ECImage GetThumbnailImage(RepositoryConnection connection, Bentley.EC.Presentation.Image.ImageKey imageKey, IExtendedParameters contextData);

        /// <summary>
        /// Gets Thumbnail stamp if provided with id of the Document Instance
        /// </summary>
        /// <param name="connection">Connection to repository <see cref="RepositoryConnection"/></param>
        /// <param name="documentGuid">ECInstance id of Document in ODS</param>
        /// <param name="contextData">Context information for the invocation</param>
        /// <returns>The thumbnail stamp</returns>
        string GetThumbnailStamp(RepositoryConnection connection, string documentGuid, IExtendedParameters contextData);
    }

    /// <summary>
    /// Interface responsible for the Navigation
    /// </summary>
    public interface IDmsNavigationProvider
    {
        /// <summary>
        /// method to return Node
        /// </summary>
        /// <param name="connection">Connection to the repository</param>
        /// <param name="key">A unique identity for node</param>
        /// <param name="contextMap">Extended Context for invocation</param>
        /// <returns>Returns The Node</returns>
        Bentley.EC.Presentation.Navigation.NavNode GetOdsNodeByKey(RepositoryConnection connection, Bentley.ECSystem.ECTypedKey key, IExtendedParameters contextMap);

        /// <summary>
        /// Returns a string representation of a node.
        /// </summary>
        /// <param name="connection">Connection to the Repository</param>
        /// <param name="navNode">The navigation node<see cref="Bentley.EC.Presentation.Navigation.NavNode"/></param>
        /// <param name="contextMap">Extended Context for invocation</param>
        /// <returns>Returns the moniker of the node</returns>
        string GetOdsMonikerByNode(RepositoryConnection connection, Bentley.EC.Presentation.Navigation.NavNode navNode, IExtendedParameters contextMap);

        /// <summary>
        /// Returns a child node enumerator.
        /// </summary>
        /// <param name="connection">Connection to Repository</param>
        /// <param name="ecNavNode">Navigation Node</param>
        /// <param name="contextMap">Extended Context for invocation</param>
        /// <returns>Returns Enumerator.</returns>
        IChildNodeEnumerator GetChildNodeEnumerator(RepositoryConnection connection, Bentley.EC.Presentation.Navigation.NavNode ecNavNode, IExtendedParameters contextMap);

        /// <summary>
        /// Get information about a folder.
        /// </summary>
        /// <param name="connection">Connection to the Repository</param>
        /// <param name="key">A unique identity for node</param>
        /// <param name="contextMap">Extended Context for invocation</param>
        /// <param name="projectNo">Project No of Node</param>
        /// <param name="callback">The Callback for information</param>
        void GetFolderInfo(RepositoryConnection connection, Bentley.ECSystem.ECTypedKey key, IExtendedParameters contextMap, int projectNo, FolderEnumDelegate callback);

        /// <summary>
        /// Gets the ODS Node by Instance
        /// </summary>
        /// <param name="connection">Repository Connection</param>
        /// <param name="instance">Instance in ODS</param>
        /// <param name="contextMap">Extended Context for invocation</param>
        /// <returns>Node</returns>
        Bentley.EC.Presentation.Navigation.NavNode GetOdsNodeByInstance(RepositoryConnection connection, Bentley.ECObjects.Instance.IECInstance instance, IExtendedParameters contextMap);
    }

    /// <summary>
    /// Provides Icon image for a ODS class instance or folder instance.
    /// </summary>
    public interface IOdsImageProvider
    {
        /// <summary>
        /// Provides a System object image based on the class name.
        /// </summary>
        /// <param name="connection">Connection to the repository.</param>
        /// <param name="className">Name of the class.</param>
        /// <param name="contextData">Invocation context.</param>
        /// <returns>System.Drawing.Image for the class instance or null if not found.</returns>
        System.Drawing.Image GetClassImage(RepositoryConnection connection, string className, IExtendedParameters contextData);

        /// <summary>
        /// Provides a System object image for a ODS folder instance.
        /// </summary>
        /// <param name="connection">Connection to the repository.</param>
        /// <param name="folderId">ODS folder id.</param>
        /// <param name="contextData">Invocation context.</param>
        /// <returns>System.Drawing.Image for the corresponding folder instance.</returns>
        System.Drawing.Image GetFolderImage(RepositoryConnection connection, int folderId, IExtendedParameters contextData);
    }
}
