/*
 * Carries whether package content may be used, an optional ForbidReason and three message strings.
 */
using BRIRIBEX.Model.Enum;

namespace BTSTypes.Objects
{
    public class PackageContentStatus
    {
        public bool CanUseContent { get; set; }
        public string ContentMessage { get; set; }
        public string DocumentMessage { get; set; }        
        public string TemplateMessage { get; set; }
        public ForbidReason? Reason { get; set; }

        /// <summary>
        /// Sets only the flag and the reason, which defaults to null. The three messages stay null
        /// until assigned.
        /// </summary>
        public PackageContentStatus(bool canUseContent, ForbidReason? forbidReason = null)
        {
            CanUseContent = canUseContent;
            Reason = forbidReason;
        }
    }
}
