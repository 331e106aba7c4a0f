/*
 * Binds IGetUpdateClass, not plain IGetClass, to IncomingPackage and declares nothing more.
 */
namespace BTSTypes
{
    public interface IIncomingPackageClass : IGetUpdateClass<IncomingPackage>
    {
    }
}
