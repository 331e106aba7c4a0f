/*
 * Design disciplines numbered 0 to 5, with Undefined as the zero default.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum DisciplineType
    {
        Undefined,
        Architecture,
        Structure,
        Mechanical,
        Electrical,
        Other,
    }
}
