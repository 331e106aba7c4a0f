/*
 * Suitability codes with an int underlying type, running from Undefined at 0 to AB at 13.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum Suitability : int
    {
        Undefined,
        SO,
        S1,
        S2,
        S3,
        S4,
        D1,
        D2,
        D3,
        D4,
        A,
        B,
        C,
        AB
    }
}
