using WSGSharp;

namespace BTSTypes
{
    public class ProjectPurpose : Purpose
    {
        /// <summary>
        /// Get or set the owning Project for this Purpose.
        /// </summary>
        [RelatedClass("Proj_PckgPrpTmpl", "Proj", Direction.Backward)]
        public Project? Project { get; set; }

        /// <summary>
        /// Gets outgoing packages (non-draft only) referencing this purpose.
        /// </summary>
        [RelatedClass("PckgPrpTmpl_OP", "OP", Direction.Forward)]
        public OutgoingPackage[]? Packages { get; set; }

        /// <summary>
        /// Gets or sets the SequenceNumber value for this purpose.
        /// </summary>
        public int SequenceNumber { get; set; }

        [RelatedClass("PckgPrpTmpl_Resps", "PckgPurpTmplResp", Direction.Forward)]
        public ProjectPurposeResponse[]? Responses;
    }
}
