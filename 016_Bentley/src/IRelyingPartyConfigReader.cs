/*
 * Declares no members, so implementing it requires no methods.
 */
namespace Bentley
{
    public interface IRelyingPartyConfigReader
    {

    }
}
