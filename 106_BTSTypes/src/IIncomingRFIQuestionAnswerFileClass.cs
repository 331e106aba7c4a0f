/*
 * Declares nothing itself and inherits IGetClass over IncomingRFIQuestionAnswerFile.
 */
namespace BTSTypes
{
    public interface IIncomingRFIQuestionAnswerFileClass : IGetClass<IncomingRFIQuestionAnswerFile>
    {
    }
}
