namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;

  internal enum HierarchyType
  {
    ProjectSpace = 99,
    Project = 1,
    WorkflowDependants = 2,
    WorkflowStateDependants = 3,
    OdsClassAttributes = 4,
    ProjectTypes = 5,
    OdsAttributeDependants = 6,
    ProjectProperties = 7,
    EnvironmentTabs = 8,
    TabColumns = 9,
    ProjectEnvironments = 10,
    DocAttributes = 11,
    DocSurrogateId = 12,
    DocGuidDependants = 13,
    TrProjectAdSinks = 14, 
    TrProjectAds = 15, 
    TrEbProjects = 16,
    TrEbProjectIssues = 17, 
    TrEbPersonDependants = 18, 
    TrEbPersonOrgs = 19,
    TrEbOrgs = 20, 
    TrEbOrgPersons = 21,
    DmsUser = 22,
  }

  internal interface ICurrentHierarchyDao
  {
    /// <summary>
    ///   Adds an entry to the hierarchy
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="objectGuid"></param>
    /// <param name="hierarchyType"></param>
    /// <param name="parentGuid"></param>
    /// <param name="distRecordId"></param>
    HierarchyUpdateResult RecordInCurrentHierarchy(
      IScopedConnection connection,
      Guid objectGuid,
      HierarchyType hierarchyType,
      Guid parentGuid,
      UInt64 distRecordId
    );

    /// <summary>
    ///   Removes an object entry and such ancestors that have no children left
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="objectGuid"></param>
    void RemoveFromCurrentHierarchy(IScopedConnection connection, Guid objectGuid);

    /// <summary>
    ///   Removes an entry of the specified hierarchy type
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="objectGuid"></param>
    /// <param name="hierarchyType"></param>
    void RemoveEntryFromCurrentHierarchy(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType);

    List<CurrentHierarchyEntry> SelectRootsInOtherHierarchyJoinedByChildren(
      IScopedConnection connection,
      Guid parentGuid,
      HierarchyType ownHierarchyType,
      HierarchyType joinedHierarchyType
    );

    /// <summary>
    ///   Gets a current hierarchy entry 
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="objectGuid"></param>
    /// <param name="hierarchyType"></param>
    /// <returns>A current hierarchy entry by its GUID and hierarchy type</returns>
    CurrentHierarchyEntry SelectEntry(
      IScopedConnection connection,
      Guid objectGuid,
      HierarchyType hierarchyType
    );

    /// <summary>
    ///   Gets an array of children of the specified type
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="parentGuid"></param>
    /// <param name="hierarchyType"></param>
    /// <returns>A list of current hierarchy entries for children of the given object GUID and of the hierarchy type specified</returns>
    List<CurrentHierarchyEntry> SelectChildren(
      IScopedConnection connection,
      Guid parentGuid,
      HierarchyType hierarchyType
    );
  }
}
