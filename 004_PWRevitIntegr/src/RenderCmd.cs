using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Render command. Test only
    /// </summary>
    public class RenderCmd : CommandBase
    {
        // ID_PHOTO_RENDERING_VIEW
        public RenderCmd() : base(1782, "ID_PHOTO_RENDERING_VIEW") { }
    }
}
