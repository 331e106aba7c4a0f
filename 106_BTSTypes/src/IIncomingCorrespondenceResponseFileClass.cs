/*
 * Empty interface that binds IGetClass to the IncomingCorrespondenceResponseFile type.
 */
namespace BTSTypes
{
    public interface IIncomingCorrespondenceResponseFileClass : IGetClass<IncomingCorrespondenceResponseFile>
    {
    }
}
