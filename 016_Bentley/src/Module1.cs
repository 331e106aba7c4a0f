using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Security.Claims;

internal static class Module1
{
    /// <summary>
    /// Returns the value of the first claim whose type equals 'tag', or null.
    /// </summary>
    internal static string GetClaimValue(IEnumerable<Claim> claims, string tag)
    {
        foreach (Claim claim in claims)
        {
            if (tag.Equals(claim.Type))
                return claim.Value;
        }
        return null;
    }

    /// <summary>
    /// Reads the region code from the Core configuration file, 1 if it can't be read.
    /// </summary>
    internal static int GetBuddiRegionCode()
    {
        int result;
        try
        {
            Configuration config = ConfigurationManager.OpenExeConfiguration(new DirectoryInfo(Assembly.GetExecutingAssembly().Location).Parent.FullName + "\\Bentley.ProjectWise.IdentityProviderRP.Core.dll");

            result = Convert.ToInt32(config.AppSettings.Settings["BuddiRegionCode"].Value);
        }
        catch (Exception) { return 1; }
        return result;
    }

    /// <summary>
    /// Returns true if both endpoint lists hold the same endpoints. A null list counts as empty.
    /// </summary>
    internal static bool AreEndpointsEqual(List<string> endpoints1, List<string> endpoints2)
    {
        if (endpoints1 == null)
            return endpoints2 == null || endpoints2.Count == 0;
        if (endpoints2 == null)
            return endpoints1.Count == 0;
        if (endpoints1.Count == 0 && endpoints2.Count == 0)
            return true;

        endpoints1 = new List<string>(endpoints1);
        endpoints2 = new List<string>(endpoints2);
        while (endpoints1.Count > 0)
        {
            string endpoint = endpoints1[0];
            if (endpoints2.RemoveAll(endpoint.Equals) <= 0)
                break;
            if (endpoints1.RemoveAll(endpoint.Equals) <= 0)
                break;
        }
        return endpoints1.Count == 0 && endpoints2.Count == 0;
    }
}
