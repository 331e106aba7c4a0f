/*
 * Forwards the start and end of the COMPARE command to ManagedServices.CommandHandlerProvider, but
 * only when no document is active as the command starts. WillStart records in _executeCommandEnded
 * whether it forwarded the start, and Ended forwards the end only in that case, so the provider
 * receives matched WillStart/Ended pairs.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Windows;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class CompareCommandHandler : ComponentManagerCommadHandler
    {
        public const string CommandName = "COMPARE";

        /// <summary>
        /// Reset at every WillStart and set only on the no-document path; Ended reads it to decide
        /// whether to forward.
        /// </summary>
        private bool _executeCommandEnded = false;

        public override void WillStart(object parameter)
        {
            _executeCommandEnded = false;

            if (null != Application.DocumentManager.MdiActiveDocument)
                return;
            
            _executeCommandEnded = true;
            if (ManagedServices.CommandHandlerProvider!= null)
                ManagedServices.CommandHandlerProvider.WillStart(CommandName);
        }
        public override void Ended(object parameter)
        {
            if (!_executeCommandEnded)
                return;
         
            if (ManagedServices.CommandHandlerProvider != null)
                ManagedServices.CommandHandlerProvider.Ended(CommandName);
        }

    }
}
