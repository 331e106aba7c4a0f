/*
 * Groups the transmittals of one project with its numeric id, optional Guid and project settings.
 */
using System;
using BTSTypes;
using ProjectWise.Managed;
using BTSTypes.Operation.GetOutgoingPackage;
using BTSTypes.Operation.GetIncomingPackage;
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWTransmittalInfo
    {
        public int ProjectId;
        public Guid? ProjectGuid;
        public PWProjectInfo ProjectSettings;
        public PWTransmittal[] Transmittals;
    }
}
