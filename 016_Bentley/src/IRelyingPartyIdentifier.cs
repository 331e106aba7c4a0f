/*
 * Declares no members, so implementers need provide no methods.
 */
namespace Bentley
{
    public interface IRelyingPartyIdentifier
    {
    }
}
