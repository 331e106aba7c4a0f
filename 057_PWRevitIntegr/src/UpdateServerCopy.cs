/*
 * Revit external command whose shown part only traces its lifetime. Construction writes a start
 * trace with the runtime class name, and Dispose writes the end trace through EndCommand.
 */
using System;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;

using DS;
using PwdiProject;

namespace PWRevitIntegr
{
    #region Command UpdateServerCopy

    [Regeneration(RegenerationOption.Manual)]
    [Transaction(TransactionMode.Manual)]
    public partial class UpdateServerCopy : IExternalCommand, IDisposable
    {
        #region Constructor

        public UpdateServerCopy()
        {
            Logger.WriteTrace("CMD STARTED: " + this.GetType().Name);
        }

        #endregion

        #region Methods ...

        private void BeginCommand()
        {
        }

        private void EndCommand()
        {
            Logger.WriteTrace("CMD ENDED: " + this.GetType().Name);
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// EndCommand is called only when disposing is true, so a false argument writes no end
        /// trace.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing == true)
            {
                EndCommand();
            }
        }

        /// <summary>
        /// Dispose() passes true, which is the path that writes the "CMD ENDED" line pairing with
        /// the constructor's trace.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }

    #endregion
}
