/*
 * Empty specialization of IGetClass over OutgoingRFIQuestionAnswerFile.
 */
namespace BTSTypes
{
    public interface IOutgoingRFIQuestionAnswerFileClass : IGetClass<OutgoingRFIQuestionAnswerFile>
    {
    }
}
