/*
 * Binds IGetClass to OutgoingCorrespondenceResponse and declares nothing else.
 */
namespace BTSTypes
{
    public interface IOutgoingCorrespondenceResponseClass : IGetClass<OutgoingCorrespondenceResponse>
    {
    }
}
