/*
 * Groups a project's id, optional guid and settings with its transmittals.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWTransmittalInfo {
        public int ProjectId;
        public System.Guid? ProjectGuid;
        public PWProjectInfo ProjectSettings;
        public PWTransmittal[] Transmittals;
    }
}
