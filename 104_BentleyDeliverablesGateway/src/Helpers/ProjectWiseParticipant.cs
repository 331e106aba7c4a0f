/*
 * Holds a participant's five permission flags, inherited from InternalUserPermissions, along with
 * a display label, a type, the original permissions and role, and whether it was explicitly added.
 * SyncSnapshot stores these in its Participants dictionary through AddParticipant and turns them
 * back into PWTrParticipant objects in ConvertParticipant.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Bentley.Deliverables.Gateway.Helpers
{
    class ProjectWiseParticipant : TransmittalTypes.InternalUserPermissions
    {
        public ProjectWiseParticipant()
        {
        }

        /// <summary>
        /// Only the five permission flags are copied from other; originalState is stored as the
        /// same reference that was passed in.
        /// </summary>
        public ProjectWiseParticipant( TransmittalTypes.InternalUserPermissions other, ProjectWiseParticipantType type, string label,
            TransmittalTypes.InternalUserPermissions originalState, string role, string originalRole, bool explicitlyAdded )
        {
            this.IsAdmin = other.IsAdmin;
            this.IsRightPublishTransmittal = other.IsRightPublishTransmittal;
            this.IsRightReceiveSubmittal = other.IsRightReceiveSubmittal;
            this.IsRightReviewAnswer = other.IsRightReviewAnswer;
            this.IsRightViewPackage = other.IsRightViewPackage;
            this.Label = label;
            this.Type = type;
            this.OriginalState = originalState;
            this.Role = role;
            this.OriginalRole = originalRole;
            this.ExplicitlyAdded = explicitlyAdded;
        }

        public string Label { get; set; }

        /// <summary>
        /// Writes the type as its enum name rather than its number in the snapshot JSON.
        /// </summary>
        [JsonConverter( typeof( StringEnumConverter ) )]
        public ProjectWiseParticipantType Type { get; set; }

        public TransmittalTypes.InternalUserPermissions OriginalState { get; set; }

        public string Role { get; set; }

        public string OriginalRole { get; set; }

        public bool ExplicitlyAdded { get; set; }
    }
}
