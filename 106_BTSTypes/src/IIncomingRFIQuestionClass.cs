/*
 * Binds IGetClass to IncomingRFIQuestion and adds no further members.
 */
namespace BTSTypes
{
    public interface IIncomingRFIQuestionClass : IGetClass<IncomingRFIQuestion>
    {
    }
}
