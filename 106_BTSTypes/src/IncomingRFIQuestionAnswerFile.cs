/*
 * Links one File to one IncomingRFIQuestionAnswer as an entity of its own. The Answer property
 * reuses the relationship name that IncomingRFIQuestionAnswer.Files declares with direction Many,
 * so one answer can have several such rows. The wrapper derives from GetClass.
 */
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFIQuestionAnswerFile : BtsEntity
    {
        [RelatedClass("File_IncRFIQstnAnswrFls", "File", Direction.One)]
        public File File { get; set; }
        [RelatedClass("IncRFIQstnAnswr_IncRFIQstnAnswrFls", "IncRFIQstnAnswr", Direction.One)]
        public IncomingRFIQuestionAnswer Answer { get; set; }
    }

    public class IncomingRFIQuestionAnswerFileClass : GetClass<IncomingRFIQuestionAnswerFile>, IIncomingRFIQuestionAnswerFileClass
    {
        public IncomingRFIQuestionAnswerFileClass(Client client, string className)
            : base(client, className)
        { }


    }
}
