/*
 * Wraps the application menu's original command handler. When a DocumentItem is chosen, it records
 * that item's full name in FileToOpen before the original handler runs. ReturnInitialHandler puts
 * the wrapped handler back as the application menu's handler. With no wrapped handler, CanExecute
 * returns true and Execute does nothing.
 */
using System;
using System.Windows.Input;
using Autodesk.Windows;

namespace ODMAManagedArx 
{
    internal class MenuCommandHandler : ICommand
    {
        private ICommand m_MainHandler = null;

        /// <summary>
        /// Stays set after execution and is only overwritten by the next DocumentItem.
        /// </summary>
        public static string FileToOpen = null;


        public MenuCommandHandler(ICommand MainHandler)
        {
            m_MainHandler = MainHandler;
        }

        public bool CanExecute(object parameter)
        {
            if (m_MainHandler == null)
                return true;

            return m_MainHandler.CanExecute(parameter);

        }

        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            if (m_MainHandler == null)
                return;

            if (parameter is DocumentItem)
            {
                DocumentItem oDocumentItem = (DocumentItem)parameter;
                FileToOpen = oDocumentItem.FullName;
            }

            //This function is run when the command is executed (when the button is clicked, etc.)
            m_MainHandler.Execute(parameter);

            return;
        }

        public void ReturnInitialHandler()
        {
            if (m_MainHandler == null)
                return;

            ComponentOwner oApplicationMenu = ComponentManager.ApplicationMenu;
            oApplicationMenu.CommandHandler = m_MainHandler;
        }

    }
}
