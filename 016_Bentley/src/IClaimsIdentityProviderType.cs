/*
 * Empty marker interface; the resolver's methods return instances of it.
 */
namespace Bentley
{
    public interface IClaimsIdentityProviderType
    {
    }
}
