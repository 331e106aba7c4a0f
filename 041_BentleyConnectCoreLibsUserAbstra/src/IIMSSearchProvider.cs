/*
 * Declares asynchronous lookups for users, groups and organizations. Most user queries take an
 * optional Action<IMSUserSelectBuilder>, so callers can name which IMSUser properties to request.
 * The paginated queries take PaginationOptions and return IMSSearchResult or
 * IMSOrganizationResult, each holding a NumFound count with its list.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public interface IIMSSearchProvider
{
    /// <summary>
    /// Both select and ultRefId default to null, so callers may omit them.
    /// </summary>
    Task<IList<IMSUser>> GetUsers(IEnumerable<string> userIds, Action<IMSUserSelectBuilder> select = null, string ultRefId = null);
    Task<IList<IMSUser>> GetUsersByEmail(IEnumerable<string> userEmails, Action<IMSUserSelectBuilder> select = null, string ultRefId = null);
    Task<string> GetUltimateIdFromUltimateRefId(string ultRefId);
    Task<IList<IMSUser>> SearchUsersByEmail(string search, string ultRefId, Action<IMSUserSelectBuilder> select = null);
    Task<IList<IMSUser>> SearchUsersByFullName(string search, string ultRefId, Action<IMSUserSelectBuilder> select = null);
    Task<IMSSearchResult> SearchUsersByEmailOrNamePaginated(string query, string ultRefId, PaginationOptions options, Action<IMSUserSelectBuilder> select = null);
    Task<IMSSearchResult> GetOrgUsersPaginated(string ultRefId, PaginationOptions options, Action<IMSUserSelectBuilder> select = null);
    Task<IMSSearchResult> GetUsersByOrgAndRole(string accountId, string roleId, PaginationOptions options, Action<IMSUserSelectBuilder> select = null);
    /// <summary>
    /// The two obsolete group calls return the column-style IMSGroupsResult, and their replacements
    /// below return a List of IMSGroup records.
    /// </summary>
    [Obsolete("This method is obsolete. Use GetImsGroupsByUltimateRefId instead.")]
    Task<IMSGroupsResult> GetGroups(string ultRefId);
    [Obsolete("This method is obsolete. Use GetImsGroupsByUltimateId instead.")]
    Task<IMSGroupsResult> GetGroupsByUltimateId(string ultId);
    Task<List<IMSGroup>> GetImsGroupsByUltimateRefId(string ultimateRefId);
    Task<List<IMSGroup>> GetImsGroupsByUltimateId(string ultimateId);
    Task<IMSSearchResult> GetUsersByUltimateRefIdAndRole(string ultimateRefId, string roleId, PaginationOptions options, Action<IMSUserSelectBuilder> select = null);
    /// <summary>
    /// Here options is optional, unlike in the other paginated calls.
    /// </summary>
    Task<IMSOrganizationResult> SearchOrgsByName(string orgName, PaginationOptions options = null);
    Task<IMSOrganization> GetOrgBySAPId(string orgSAPId);
}
