/*
 * Revit external command whose shown part only traces its lifetime. Construction logs the start
 * with the class name, and Dispose logs the end through EndCommand.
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
    #region Command Options

    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public partial class Options : IExternalCommand, IDisposable
    {
        #region Constructor

        public Options()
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
        /// The end trace depends on disposing being true; passing false skips it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing == true)
            {
                EndCommand();
            }
        }

        /// <summary>
        /// Disposing the command through this method is what writes the matching "CMD ENDED" line.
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
