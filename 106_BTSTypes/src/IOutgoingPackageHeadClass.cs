/*
 * Specializes IGetClass to OutgoingPackageHead with an empty body.
 */
namespace BTSTypes
{
    public interface IOutgoingPackageHeadClass : IGetClass<OutgoingPackageHead>
    {
    }
}
