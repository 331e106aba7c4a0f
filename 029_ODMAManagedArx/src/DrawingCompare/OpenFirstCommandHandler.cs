/*
 * Supplies the command behind the first-file open button on the compare ribbon tab. Execute reads
 * COMPAREFIRSTPATH and hands it to AcadUtils.OpenFromProjectwise, calling the native
 * executeOpenFirstCommand from AcVDiff.crx only when that returns false.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Input;
using Autodesk.AutoCAD.ApplicationServices.Core;
using ODMAManagedArx.Utils;

namespace ODMAManagedArx.DrawingCompare
{
    public class OpenFirstCommandHandler : ICommand
    {
        #region Imports
        /// <summary>
        /// Resolved by name from AcVDiff.crx on first call, using stdcall.
        /// </summary>
        [DllImport("AcVDiff.crx", CallingConvention = CallingConvention.StdCall)]
        public static extern void executeOpenFirstCommand();
        #endregion

        #region ICommand Members
        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            // The button stays enabled, since CanExecute ignores its parameter.
            return true;
        }

        public void Execute(object parameter)
        {
            var path = Application.GetSystemVariable("COMPAREFIRSTPATH").ToString();
            if (!AcadUtils.OpenFromProjectwise(path))
            {
                executeOpenFirstCommand();
            }
        }

        public void RaiseChanged()
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, new EventArgs());
            }
        }
        #endregion
    }
}
