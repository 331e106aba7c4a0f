/*
 * Lists notification severities; Info is zero and so the default.
 */
namespace PwdiProjectPresentation.ProjectPresentation
{
    public enum NotifyItemType
    {
        Info = 0,
        Error,
        Warning,
    }
}
