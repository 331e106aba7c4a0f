/*
 * No own members; it inherits IGetClass for OutgoingRFIQuestionAnswer.
 */
namespace BTSTypes
{
    public interface IOutgoingRFIQuestionAnswerClass : IGetClass<OutgoingRFIQuestionAnswer>
    {
    }
}
