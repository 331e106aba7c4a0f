/*
 * Join record linking one File to one OutgoingRFIQuestion, matched from the question side by
 * OutgoingRFIQuestion.Files.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingRFIQuestionFile : BtsEntity
    {
        [RelatedClass("File_OutRFIQstnFls", "File", WSGSharp.Direction.ToClass)]
        public File File { get; set; }

        [RelatedClass("OutRFIQstn_OutRFIQstnFls", "OutRFIQstn", WSGSharp.Direction.ToClass)]
        public OutgoingRFIQuestion Question { get; set; }
    }
}
