/*
 * Specializes IGetClass for IncomingPackageHead with no members of its own.
 */
namespace BTSTypes
{
    public interface IIncomingPackageHeadClass : IGetClass<IncomingPackageHead>
    {
    }
}
