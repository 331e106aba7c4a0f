using System;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Print command
    /// </summary>
    public class PrintFile : CommandBase, IDisposable
    {
        // Command handler for Print command that shows
        // custom dialog that contains printer drivers from local computer
        // and from server
        // wm command 57607
        private unsafe PrintHookHandler* m_pPrintHookHandler;

        public PrintFile() : base(57607, "ID_REVIT_FILE_PRINT")
        {
            unsafe
            {
                PrintHookHandler* pHandler =
                    (PrintHookHandler*)NativeModule.@new(176ul);
                try
                {
                    this.m_pPrintHookHandler = pHandler != null ? NativeModule.ConstructPrintHookHandler(pHandler) : (PrintHookHandler*)null;
                }
                catch
                {
                    NativeModule.delete((void*)pHandler);
                    throw;
                }
            }
        }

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
