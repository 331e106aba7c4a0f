/*
 * Attribute roles fall in groups: 0 and 1 basic, 10 and 11 impact assessment, and 0x65 to 0x68
 * (101 to 104) for the EB object kinds.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWRFIAttributeRole
    {
        Default = 0,
        Priority = 1,
        ImpactAssessmentHeader = 10,
        ImpactAssessmentRow = 11,
        EBDocument = 0x65,
        EBLocation = 0x66,
        EBProject = 0x67,
        EBTag = 0x68
    }
}
