/*
 * Class with no members, holding no state or behaviour.
 */
namespace Bentley
{
    public class RelyingPartyConfigReader
    {
    }
}
