using System;
using System.Windows.Input;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Ribbon;

namespace ODMAManagedArx 
{
    class RibbonCommandHandler : ICommand
    {
        private string command = null;
        public RibbonCommandHandler(string comm)
        {
            command = comm;
        }
        public void Execute(object parameter)
        {
            //This function is run when the command is executed (when the button is clicked, etc.)
            RibbonCommandButton btn = parameter as RibbonCommandButton;
            //Command must end with a newline character to be executed.
            var doc = Application.DocumentManager.MdiActiveDocument;
            if (doc != null)
                doc.SendStringToExecute(command, false, true, true);
            if (btn != null)
            {
                btn.IsCheckable = false;
                btn.IsChecked = false;
            }
        }
        public bool CanExecute(object parameter)
        {
            return true;
        }
        public event EventHandler CanExecuteChanged;
    }
}
