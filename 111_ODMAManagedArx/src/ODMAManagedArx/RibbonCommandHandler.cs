/*
 * A ribbon command that queues a fixed command string on the active AutoCAD document. It is always
 * executable and leaves the clicked button unchecked.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Ribbon;
using System;
using Autodesk.AutoCAD.Windows;

namespace ODMAManagedArx
{
    internal  class RibbonCommandHandler : System.Windows.Input.ICommand
    {
        string command;
        public RibbonCommandHandler(string comm)
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, null);
            }
            command = comm;
        }
        public bool CanExecute(object parameter)
        {
            return true;
        }

        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            RibbonCommandButton oButton = parameter as RibbonCommandButton;
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc != null)
            {
                // Arguments are activate=false, wrapUpInactiveDoc=true, echoCommand=true. The
                // string runs after this handler returns and must carry its own terminator to
                // complete.
                doc.SendStringToExecute(command, false, true, true);
            }
         
            if (oButton != null)
            {
                // Runs even when no document is open, so the button never stays shown as toggled.
                oButton.IsCheckable = false;
                oButton.IsChecked = false;
            }
        }
    }
}
