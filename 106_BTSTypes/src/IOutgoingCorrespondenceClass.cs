/*
 * Binds IClass to OutgoingCorrespondence without adding members.
 */
namespace BTSTypes
{
    public interface IOutgoingCorrespondenceClass : IClass<OutgoingCorrespondence>
    {
    }
}
