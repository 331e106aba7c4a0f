/*
 * Limits DMS odmaid caching to a using block. Construction turns caching on through the static
 * WDManager.Dms, and Dispose turns it off. DmsInterface2 implementations also get the
 * reference-info cache flag; other implementations get only the odmaid cache.
 */
namespace CivilDataShortcut
{
    public class OdmaidCacheEnabler : System.IDisposable
    {
        private bool _refInfoCacheEnabled = false;
        public OdmaidCacheEnabler()
        {
            if (WDManager.Dms != null)
            {
                if (WDManager.Dms is DmsInterface2)
                {
                    _refInfoCacheEnabled = (WDManager.Dms as DmsInterface2).SetCacheEnabled(true, true);
                }
                else if (WDManager.Dms != null)
                {
                    _refInfoCacheEnabled = false;
                    WDManager.Dms.SetCacheEnabled(true);
                }
            }
        }

        /// <summary>
        /// The flag returned by the enabling call is passed back unchanged when disabling.
        /// </summary>
        public void Dispose()
        {
            if (WDManager.Dms is DmsInterface2)
            {
                (WDManager.Dms as DmsInterface2).SetCacheEnabled(false, _refInfoCacheEnabled);
            }
            else if (WDManager.Dms != null)
            {
                WDManager.Dms.SetCacheEnabled(false);
            }
        }
    }
}
