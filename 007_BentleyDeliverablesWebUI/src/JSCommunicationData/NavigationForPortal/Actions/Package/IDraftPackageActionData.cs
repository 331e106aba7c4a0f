using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package
{
    /// <remarks>Internal to ensure JS serialization methods can be exhaustive.</remarks>
    internal interface IDraftPackageActionData : IPackageActionData
    {
        [JsonProperty(PropertyName = "templateType")]
        TemplateTypeDraft TemplateType { get; }
    }
}
