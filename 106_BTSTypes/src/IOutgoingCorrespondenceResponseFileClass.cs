/*
 * Declares no members beyond IGetClass over OutgoingCorrespondenceResponseFile.
 */
namespace BTSTypes
{
    public interface IOutgoingCorrespondenceResponseFileClass : IGetClass<OutgoingCorrespondenceResponseFile>
    {
    }
}
