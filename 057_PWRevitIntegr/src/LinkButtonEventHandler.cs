/*
 * Defines a callback type that takes no arguments and returns nothing.
 */
namespace PWRevitIntegr
{
    public delegate void LinkButtonEventHandler();
}
