using DmsApi.Interfaces;

namespace PwdiProjectPresentationDms
{
    /// <summary>
    /// The DMS provider of the presentation, handed in by the host plug-in
    /// </summary>
    public static class Dms
    {
        public static IDmsProvider Provider { get; set; }
    }
}
