namespace DmsUtility
{
    /// <summary>
    /// caches true/false if environment has code rules defined.
    /// </summary>
    internal class CachedEnvironmentsWithCodeRules
    {
        private class Implementer : CachedMap<IntIdInDsrcKey, bool>
        {
            public Implementer(ref CacheDynParams CDP) : base(ref CDP) { }
        }
    }
}
