using System;
using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package
{
    // This interface may not comprehensive, as it was desgined for use by an internal JS
    // serialization library (.Net JSON.net does not allow us to define our own JSON schema)
    public interface IPackageActionData : IActionData
    {
        [JsonProperty(PropertyName = "repositoryId")]
        string RepositoryId { get; set; }

        [JsonProperty(PropertyName = "packageId")]
        Guid PackageId { get; set; }

        [JsonProperty(PropertyName = "packageDirection")]
        PackageDirection PackageDirection { get; }

        [JsonProperty(PropertyName = "packageType")]
        PackageType PackageType { get; }
    }
}
