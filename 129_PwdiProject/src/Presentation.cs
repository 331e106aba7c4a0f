/*
 * Presentation categories numbered 0 to 5, with Undefined as the zero default.
 */
using System.ComponentModel.DataAnnotations;


namespace PwdiProject
{
    public enum Presentation
    {
        Undefined,
        Dimensioning,
        Hatching_and_shading,
        Model_related_elements,
        Plotpaper_related_elements,
        Text,
    }
}
