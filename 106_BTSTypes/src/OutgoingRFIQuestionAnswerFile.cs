/*
 * Join record linking one File to one OutgoingRFIQuestionAnswer. The Answer side uses the same
 * relationship name as OutgoingRFIQuestionAnswer.Files.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingRFIQuestionAnswerFile : BtsEntity
    {
        [RelatedClass("File_OutRFIQstnAnswrFls", "File", WSGSharp.Direction.ToClass)]
        public File File { get; set; }

        [RelatedClass("OutRFIQstnAnswr_OutRFIQstnAnswrFls", "OutRFIQstnAnswr", WSGSharp.Direction.ToClass)]
        public OutgoingRFIQuestionAnswer Answer { get; set; }
    }
}
