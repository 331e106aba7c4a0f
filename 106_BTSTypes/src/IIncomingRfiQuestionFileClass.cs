/*
 * Binds IGetClass to IncomingRFIQuestionFile, spelled RFI unlike this interface's own name.
 */
namespace BTSTypes
{
    public interface IIncomingRfiQuestionFileClass : IGetClass<IncomingRFIQuestionFile>
    {
    }
}
