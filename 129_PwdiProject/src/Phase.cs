/*
 * Lifecycle phases numbered 0 to 4, with Undefined as the default.
 */
using System.ComponentModel.DataAnnotations;


namespace PwdiProject
{
    public enum Phase
    {
        Undefined,
        WorkInProgress,
        Shared,
        Published,
        Archive,
    }
}
