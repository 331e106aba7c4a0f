/*
 * Connects the drawing compare ribbon and dialogs to custom handlers. AttachRibbonHook finds the
 * ribbon tab with id ACAD.ID_DwgCompare, or waits for it through the tab collection's
 * CollectionChanged event, then gives the two open buttons the custom command handlers. If either
 * button is missing, the tab's Activated event retries the attach. SetCompareHook and
 * SetInformationHook store a WinHooks wrapping the matching WPF hook in a shared static field, and
 * UnHook disposes whichever was set last.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.Windows;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class Hooks
    {
        /// <summary>
        /// Only the most recently set hook is kept, and that one is what UnHook disposes.
        /// </summary>
        private static WinHooks hookHandler;

        public static void SetCompareHook()
        {
            hookHandler = new WinHooks(new CompareHook());
        }

        public static void SetInformationHook()
        {
            hookHandler = new WinHooks(new InformationHook());
        }

        public static void UnHook()
        {
            if (hookHandler != null)
            {
                hookHandler.Dispose();
            }
        }

        public static void AttachRibbonHook()
        {
            var compareTab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.FirstOrDefault(tab => tab.Id == "ACAD.ID_DwgCompare");
            if(compareTab != null)
            {
                AttachCompareTab(compareTab);
            }
            else
            {
                RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.CollectionChanged += tabsChangedHandler;
            }
        }

        /// <summary>
        /// Handlers live in static fields, so every attach reuses the same delegate and handler
        /// instances.
        /// </summary>
        private static NotifyCollectionChangedEventHandler tabsChangedHandler = new NotifyCollectionChangedEventHandler(Tabs_CollectionChanged);
        private static OpenFirstCommandHandler openFirstHandler = new OpenFirstCommandHandler();
        private static OpenSecondCommandHandler openSecondHandler = new OpenSecondCommandHandler();
        private static EventHandler tabActivated = new EventHandler(Tab_Activated);

        static void Tabs_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            var compareTab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.FirstOrDefault(tab => tab.Id == "ACAD.ID_DwgCompare");
            if (compareTab != null)
            {
                AttachCompareTab(compareTab);
            }
        }

        private static void AttachCompareTab(RibbonTab tab)
        {
            // Both flags must end true for the tab to count as done; FindItem is called with
            // sub-item search enabled in each panel.
            var button1Processed = false;
            var button2Processed = false;
            foreach (var panel in tab.Panels)
            {
                var btn = panel.FindItem("AcDWG1OpenButton", true) as RibbonButton;
                if (btn != null)
                {
                    btn.CommandHandler = openFirstHandler;
                    button1Processed = true;
                }
                btn = panel.FindItem("AcDWG2OpenButton", true) as RibbonButton;
                if (btn != null)
                {
                    btn.CommandHandler = openSecondHandler;
                    button2Processed = true;
                }
            }
            if (!button1Processed || !button2Processed)
            {
                // When a button is missing, each activation reruns this method, and every run that
                // still misses one adds another subscription.
                tab.Activated += tabActivated;
            }
        }
        static void Tab_Activated(object sender, EventArgs e)
        {
            var tab = sender as RibbonTab;
            if (tab != null)
            {
                AttachCompareTab(tab);
            }
        }
    }
}
