/*
 * Binds IGetUpdateClass to IncomingRFI; the body declares no members.
 */
namespace BTSTypes
{
    public interface IIncomingRFIClass : IGetUpdateClass<IncomingRFI>
    {
    }
}
