/*
 * Links one File to one OutgoingCorrespondenceResponse. The Response property carries the
 * OutCorrResp_OutCorrRespFls name that OutgoingCorrespondenceResponse.Files declares with
 * direction Many. The wrapper derives from GetClass and only forwards its constructor arguments.
 */
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingCorrespondenceResponseFile : BtsEntity
    {
        [RelatedClass("File_OutCorrRespFls", "File", Direction.One)]
        public File File { get; set; }
        [RelatedClass("OutCorrResp_OutCorrRespFls", "OutCorrResp", Direction.One)]
        public OutgoingCorrespondenceResponse Response { get; set; }
    }

    public class OutgoingCorrespondenceResponseFileClass : GetClass<OutgoingCorrespondenceResponseFile>, IOutgoingCorrespondenceResponseFileClass
    {
        public OutgoingCorrespondenceResponseFileClass(Client client, string className)
            : base(client, className)
        { }
    }
}
