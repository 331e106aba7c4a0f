/*
 * States of a bound location; NotSet is zero, the default.
 */
namespace PwdiProjectPresentation.Utils
{
    public enum BoundLocationState
    {
        NotSet = 0,
        Available,
        NotAvailable,
        Unknown
    }
}
