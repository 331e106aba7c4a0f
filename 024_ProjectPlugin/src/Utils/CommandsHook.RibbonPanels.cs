using System.Collections.Generic;
using Autodesk.Windows;

namespace ProjectPlugin.Utils
{
    internal partial class CommandsHook
    {
        /// <summary>
        /// Hooks the handled commands among a ribbon panel's items: buttons, split and list buttons, and the items
        /// of row panels.
        /// </summary>
        private void ProcessRibbonPanel(RibbonPanel oRp)
        {
            if (oRp?.Source == null) return;
            ProcessRibbonItems(oRp.Source.Items);
        }

        private void ProcessRibbonItems(IEnumerable<RibbonItem> items)
        {
            foreach (var item in items)
            {
                if (item is RibbonRowPanel row)
                    ProcessRibbonItems(row.Items);
                else if (item is RibbonSplitButton splitButton)
                    ProcessSplitButtonItems(splitButton);
                else if (item is RibbonListButton listButton)
                    ProcessListButtonItems(listButton);
                else if (item is RibbonCommandItem commandItem)
                    HookItem(commandItem);
            }
        }
    }
}
