/*
 * Holds a user search result: a NumFound count and a Users list that starts empty.
 */
using System.Collections.Generic;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class IMSSearchResult {
    public int NumFound { get; set; }
    public IList<IMSUser> Users { get; set; } = new List<IMSUser>();
}
