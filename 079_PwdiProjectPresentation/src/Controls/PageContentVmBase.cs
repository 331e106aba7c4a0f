/*
 * Declares an observable type that adds no members to PropertyObservable.
 */
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Controls
{
    public class PageContentVmBase : PropertyObservable
    {
    }
}
