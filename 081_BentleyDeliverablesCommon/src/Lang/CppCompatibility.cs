/*
 * Looks up a localized resource string by its id, using the culture currently set on the
 * resources.
 */
using System.Text;
using Bentley.Deliverables.Common.Properties;

namespace Bentley.Deliverables.Common.Lang
{
    public static class CppCompatibility
    {
        public static string GetByIdProjectWiseDeliverablesManagementClientNativeLang(string id)
        {
            return Resources.ResourceManager.GetString(id, Resources.Culture);
        }
    }
}
