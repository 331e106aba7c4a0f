/*
 * Describes an organization by its ultimate id, name and SAP id, and UltimateReferenceId starts as
 * an empty list, not null.
 */
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class IMSOrganization {
    public string UltimateId { get; set; }
    
    public string UltimateName { get; set; }
    
    public string UltimateSAPId { get; set; }
    public IEnumerable<string> UltimateReferenceId { get; set; } = new List<string>();
}
