/*
 * Revit external command whose shown part only traces its lifetime. Start and end lines go through
 * DS.Logger, named in full, when the object is constructed and when it is disposed.
 */
using System;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;

using PwdiProject;


namespace PWRevitIntegr
{
    #region Command OpenLocalProject

    [Regeneration(RegenerationOption.Manual)]
    [Transaction(TransactionMode.Manual)]
    public partial class OpenLocalProject : IExternalCommand, IDisposable
    {
        #region Constructor

        public OpenLocalProject()
        {
            DS.Logger.WriteTrace("CMD STARTED: " + this.GetType().Name);
        }

        #endregion

        #region Methods ...

        private void EXECUTE()
        {
        }

        private void END()
        {
            DS.Logger.WriteTrace("CMD ENDED: " + this.GetType().Name);
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// END runs only when disposing is true, so a false call leaves the end trace unwritten.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing == true)
            {
                END();
            }
        }

        /// <summary>
        /// Dispose() passes true, so it is this call that closes the trace pair.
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
