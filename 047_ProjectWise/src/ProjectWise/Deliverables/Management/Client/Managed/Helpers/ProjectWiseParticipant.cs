/*
 * Holds one participant's five permission flags together with a label, a participant type, a role
 * and a snapshot of earlier permissions and role, so current and original settings sit side by
 * side. The copying constructor reads the flags from one permissions object and keeps the
 * original-state object separately. Json.NET writes Type as the enum member name, not its number.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal class ProjectWiseParticipant : InternalUserPermissions
    {
        public ProjectWiseParticipant() { }
        /// <summary>
        /// The flags are copied by value from other. OriginalState keeps the very object passed in,
        /// so later changes to that object show through it.
        /// </summary>
        public ProjectWiseParticipant(InternalUserPermissions other, ProjectWiseParticipantType type, string label, InternalUserPermissions originalState, string role, string originalRole,
            bool explicitlyAdded)
        {
            IsAdmin = other.IsAdmin;
            IsRightPublishTransmittal = other.IsRightPublishTransmittal;
            IsRightReceiveSubmittal = other.IsRightReceiveSubmittal;
            IsRightReviewAnswer = other.IsRightReviewAnswer;
            IsRightViewPackage = other.IsRightViewPackage;
            Label = label;
            Type = type;
            OriginalState = originalState;
            Role = role;
            OriginalRole = originalRole;
            ExplicitlyAdded = explicitlyAdded;
        }

        public string Label { get; set; }
        [JsonConverter(typeof(StringEnumConverter))]
        public ProjectWiseParticipantType Type { get; set; }
        public InternalUserPermissions OriginalState { get; set; }
        public string Role { get; set; }
        public string OriginalRole { get; set; }
        public bool ExplicitlyAdded { get; set; }
    }
}
