using System;


namespace DmsUtility
{
    /// <summary>
    /// caches the set of triggered columns for each Environment
    /// </summary>
    internal class CachedTriggers
    {

        private class Implementer : CachedMap<IntIdInDsrcKey, EnvironmentTriggeredColumns>
        {
            public Implementer(ref CacheDynParams CDP) : base(ref CDP) { }
        }
    }
}
