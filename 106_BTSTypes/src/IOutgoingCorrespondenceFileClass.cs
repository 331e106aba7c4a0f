/*
 * No own members; IGetClass is applied to OutgoingCorrespondenceFile.
 */
namespace BTSTypes
{
    public interface IOutgoingCorrespondenceFileClass : IGetClass<OutgoingCorrespondenceFile>
    {
    }
}
