/*
 * Links one stored file to one incoming correspondence response through two RelatedClass
 * relations, each in the One direction.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingCorrespondenceResponseFile : BtsEntity
    {
        [RelatedClass("File_IncCorrRespFls", "File", Direction.One)]
        public File File { get; set; }

        [RelatedClass("IncCorrResp_IncCorrRespFls", "IncCorrResp", Direction.One)]
        public IncomingCorrespondenceResponse Response { get; set; }
    }
}
