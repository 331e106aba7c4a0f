using System;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Save tool in central file
    /// </summary>
	public class SaveToCentral : CommandBase, IDisposable
	{
        private unsafe SaveToCentralHookHandler *hook;

        // WM_ 32869 can be also used
        public unsafe SaveToCentral(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            this.hook = null;
		}

        public SaveToCentral() : this(32869, "ID_FILE_SAVE_TO_MASTER") { }
        /// <summary>
        /// Dispose in public
        /// </summary>
        new public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
