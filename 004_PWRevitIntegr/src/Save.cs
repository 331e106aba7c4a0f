using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command as base class for Save As RFA,RVT, RTE, RFT
    /// Command ID: 57604
    /// </summary>
    public class SaveAs : CommandBase
    {
        // Method returns current type of document.
        // Can be overridden by child command handlers
        // to return corresponding types
        protected virtual DocumentStorage.DocType SaveAsDocumentType()
        {
            return Utils.GetActiveDocumentType();
        }
        public SaveAs(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId) { }
        public SaveAs() : base(57604, "") { }
    }

    /// <summary>
    /// Command handler for Save As RVT command from File->Save As-> Revit Family Project menu item
    /// </summary>
    public class SaveAsProject : SaveAs
    {
        protected override DocumentStorage.DocType SaveAsDocumentType()
        {
            return DocumentStorage.DocType.Project;
        }
    }

    /// <summary>
    /// Command handler for Save As RFA command from File->Save As-> Revit Family menu item
    /// </summary>
    public class SaveAsFamily : SaveAs
    {
        protected override DocumentStorage.DocType SaveAsDocumentType()
        {
            return DocumentStorage.DocType.Family;
        }
    }

    /// <summary>
    /// Command handler for Save As RTE command from File->Save As-> Revit Family Template menu item
    /// </summary>
    public class SaveAsTemplate : SaveAs
    {
        protected override DocumentStorage.DocType SaveAsDocumentType()
        {
            return DocumentStorage.DocType.Template;
        }
    }
}
