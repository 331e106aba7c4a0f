/*
 * Specializes IGetClass to IncomingCorrespondenceResponse and declares nothing else itself.
 */
namespace BTSTypes
{
    public interface IIncomingCorrespondenceResponseClass : IGetClass<IncomingCorrespondenceResponse>
    {
    }
}
