/*
 * Sends named native Revit commands to one shared handler. BindCommand looks up the command by
 * name and attaches the cached delegate to the Executed event of a newly created add-in binding.
 * UnbindCommand removes the binding only when the command has one.
 */
#region Namespaces

using System;
using System.Windows.Forms;



using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

#endregion

namespace PWRevitIntegr
{
    public partial class CommandsBinding
    {
        private EventHandler<ExecutedEventArgs> m_pBindingExecuteDelegate = null;

        
public CommandsBinding()
        {
            // One delegate instance is built up front, so every binding attaches the same handler
            // object.
            this.m_pBindingExecuteDelegate = this.BindingExecuteHandler;
        }
        
        //Bind command to the default Slave handler
        public void BindCommand(string sCmd)
        {
            RevitCommandId cmdId = RevitCommandId.LookupCommandId(sCmd);

            RevitPlugin.Instance.GetUIApplication().CreateAddInCommandBinding(cmdId).Executed += m_pBindingExecuteDelegate;
        }

        //Unbind command to the default Slave handler
        public void UnbindCommand(string sCmd)
        {
            RevitCommandId cmdId = RevitCommandId.LookupCommandId(sCmd);

            if (cmdId.HasBinding == true)
                RevitPlugin.Instance.GetUIApplication().RemoveAddInCommandBinding(cmdId);
        }

    }

}
