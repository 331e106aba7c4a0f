/*
 * Holds an organization search result: a NumFound count and an Organizations list that starts
 * empty.
 */
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class IMSOrganizationResult {
    public int NumFound { get; set; }
    public IList<IMSOrganization> Organizations { get; set; } = new List<IMSOrganization>();
}
