/*
 * Empty specialization of IGetClass for IncomingRFIQuestionAnswer objects.
 */
namespace BTSTypes
{
    public interface IIncomingRFIQuestionAnswerClass : IGetClass<IncomingRFIQuestionAnswer>
    {
    }
}
