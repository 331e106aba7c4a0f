/*
 * Binds IClass to IncomingCorrespondence without declaring any further members.
 */
namespace BTSTypes
{
    public interface IIncomingCorrespondenceClass : IClass<IncomingCorrespondence>
    {
    }
}
