using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal
{
    /// <summary>
    /// Individual action data packet received from the JS app browser instance.
    /// </summary>
    public interface IActionData
    {
        /// <summary>
        /// May be used in <see cref="Message"/> logging.
        /// </summary>
        [JsonProperty(PropertyName = "actionType")]
        ActionType ActionType { get; }
    }
}
