/*
 * Empty interface over IGetClass for the IncomingPackageItem type.
 */
namespace BTSTypes
{
    public interface IIncomingPackageItemClass : IGetClass<IncomingPackageItem>
    {
    }
}
