/*
 * Looks up action texts by name from one shared resource manager. The manager is created on the
 * first call and set to the system culture code.
 */
using System.Reflection;

namespace KNAction
{
    /// <summary>The texts of the actions, from KNAction.ProjectResources in the culture DranoTo uses.</summary>
    internal static class PublicVars
    {
        static WelriLia.VTolerantResourceManager s_resourceManager;

        public static string GetLocalizedString(string name)
        {
            // The culture is read only on that first call, so later changes to it are not picked
            // up.
            if (s_resourceManager == null)
            {
                s_resourceManager = new WelriLia.VTolerantResourceManager("KNAction.ProjectResources", "KNAction.ProjectResources", Assembly.GetExecutingAssembly());
                s_resourceManager.SetCulture(DranoTo.KNSystem.CultureCode);
            }
            return s_resourceManager.GetString(name);
        }
    }
}
