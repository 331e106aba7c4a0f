namespace DmsUtility
{
    /// <summary>
    /// caches the document buffer for each project
    /// </summary>
    internal class CachedProjectBuffer
    {

        private class Implementer : CachedMap<int, DMSServerExtension.IDmsBuffer>
        {
            public Implementer(ref CacheDynParams CDP) : base(ref CDP) { }
        }
    }
}
