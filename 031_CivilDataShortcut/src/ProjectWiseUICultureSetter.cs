/*
 * Applies the static Culture, which WDManager's constructor sets, to the current thread's UI
 * culture for the length of a using block. Dispose restores the previous UI culture.
 */
using System.Threading;
using System.Globalization;

namespace CivilDataShortcut
{
    public class ProjectWiseUICultureSetter : System.IDisposable
    {
        System.Globalization.CultureInfo originalCultureInfo;
        bool bNeedRevertCulture = false;

        internal static System.Globalization.CultureInfo Culture { get; set; }

        public ProjectWiseUICultureSetter()
        {
            // Errors while swapping are swallowed. With a null Culture nothing changes, and
            // Dispose then leaves the thread untouched.
            try
            {
                if (Culture != null)
                {
                    originalCultureInfo = Thread.CurrentThread.CurrentUICulture;
                    Thread.CurrentThread.CurrentUICulture = ProjectWiseUICultureSetter.Culture;
                    bNeedRevertCulture = true;
                }
            }
            catch (System.Exception)
            {

            }
        }

        public void Dispose()
        {
            if (bNeedRevertCulture)
            {
                Thread.CurrentThread.CurrentUICulture = originalCultureInfo;
            }
        }
    }
}
