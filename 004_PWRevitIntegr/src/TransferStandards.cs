using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Transfer Standards command
    /// </summary>
    public class TransferStandards : CommandBase
    {
        // ID_TRANSFER_PROJECT_STANDARDS 33699
        public TransferStandards() : base(33699, "ID_TRANSFER_PROJECT_STANDARDS") { }
    }
}
