/*
 * Origin of an error, with Unknown as the zero default and two named sources.
 */
namespace Bentley.Deliverables.WebUI.ErrorHandling
{
    public enum ErrorType
    {
        Unknown = 0,
        ProjectWise = 1,
        Pwdm = 2
    }
}
