/*
 * Empty interface that specializes IGetClass for IncomingCorrespondenceFile objects.
 */
namespace BTSTypes
{
    public interface IIncomingCorrespondenceFileClass : IGetClass<IncomingCorrespondenceFile>
    {
    }
}
