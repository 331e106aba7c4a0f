/*
 * Links a purpose response back to the project purpose that owns it.
 */
using WSGSharp;

namespace BTSTypes
{
    public class ProjectPurposeResponse : PurposeResponse
    {
        [RelatedClass("PckgPrpTmpl_Resps", "PckgPurpTmpl", Direction.Backward)]
        public ProjectPurpose? Purpose { get; set; }
    }
}
