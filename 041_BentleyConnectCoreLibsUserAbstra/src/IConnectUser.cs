/*
 * Declares what a signed-in user exposes: profile fields, roles, claim lookups and an asynchronous
 * fetch of the matching IMSUser record. GetClaimVal takes several candidate keys through params,
 * while GetClaimValues takes a single key.
 */
using System.Collections.Generic;
using System.Security.Claims;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public interface IConnectUser
{
    string UserId { get; }
    string Email { get; }
    string FirstName { get; }
    string LastName { get; }
    string UltimateReferenceId { get; }
    string OrganizationName { get; }
    bool IsUnaffiliated { get; }
    IEnumerable<string> Roles { get; }
    string UltimateSite { get; }
    bool UserHasRole(string roleName);
    Task<IMSUser> GetIMSUser();
    string GetClaimVal(params string[] tryClaimKeys);
    IEnumerable<string> GetClaimValues(string claimKey);
}
