/*
 * Declares the COM-visible contract for registering, looking up and listing projects, reading
 * their properties, and marking them as favorites or recently used. IWSGProjectInfo is the
 * read-only view of one project. Project ids cross the interface as strings, and project
 * properties come back as string-to-string dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Bentley.Cloud.ThickClient.Util;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// This provides the existing Cloud API for Connect.Service.Project
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectSpaceConnector : ICloudServiceConnector, IDisposable
    {
        /// <summary>
        /// Location is a free string passed alongside latitude and longitude doubles. Industry and
        /// asset are passed as int ids, matching IndustryId and AssetTypeId on IWSGProjectInfo.
        /// </summary>
        string RegisterProject(String number, String name, String location, Double latitude, Double longitude, int industryId, int assetId);
        void UnregisterProject(String projectGuid);
        IWSGProjectInfo GetProject(String id);
        List<IWSGProjectInfo> FindProject(String name);
        Boolean ProjectExists(String name);
        List<IWSGProjectInfo> GetProjects();
        List<IWSGProjectInfo> GetMyProjects();
        Dictionary<String, String> GetProjectPropertyNames();
        Dictionary<String, String> GetProjectProperties(String projectId);

        void AddProjectToFavorite(String projectId);
        void RemoveProjectFromFavorite(String projectId);

        /// <summary>
        /// Unlike the favorite methods, adding to the MRU list takes the project name as well as
        /// its id.
        /// </summary>
        void AddProjectToMRU(String projectId, String projectName);
    }
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IWSGProjectInfo
    {
        String Name { get; }
        String Id { get; }
        String Description { get; }
        String Active { get; }
        String AssetType { get; }
        String Industry { get; }
        String LastModified { get; }
        String Location { get; }
        String Number { get; }
        String RegisteredDate { get; }
        String Status { get; }
        /// <summary>
        /// The other flags here are Booleans too, while Active and Status are strings.
        /// </summary>
        Boolean eBBacked { get; }
        int AssetTypeId { get; }
        int IndustryId { get; }
        Double Latitude { get; }
        Double Longitude { get; }
        Boolean LocationIsUsingLatLong { get; }
        Boolean IsFavorite { get; }
        Boolean IsMRU { get; }
        string CountryCode { get; }

        //Returns true if the project has invited the user.
        //Returns false otherwise.
        Boolean HasInvitedMe { get; }
    }
}
