using System;
using System.Linq;

using System.Runtime.InteropServices;


using Diag = System.Diagnostics;

using Windows = System.Windows;
using System.Windows.Input;
using System.Collections.Specialized;

using AcContMgd = Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.ApplicationServices.Core;

using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using AcApDocMng = Autodesk.AutoCAD.ApplicationServices.DocumentCollection;
using AcDbData = Autodesk.AutoCAD.DatabaseServices;
using AcEdData = Autodesk.AutoCAD.EditorInput;
using AcGData = Autodesk.AutoCAD.Geometry;
using AcPlData = Autodesk.AutoCAD.PlottingServices;
using AcPublish = Autodesk.AutoCAD.Publishing;
using AcRibbon = Autodesk.Windows;
using AcUiData = Autodesk.AutoCAD.Windows.Data;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Ribbon;
using ODMAManagedArx.MgdUtils;
using Autodesk.Windows;

namespace ODMAManagedArx.DrawingCompare
{
    public class Hooks
    {
        private static WinHooks hookHandler;
        private static string _compareResultFilePath;

        public static void SetCompareHook()
        {
            hookHandler = new WinHooks(new CompareHook());
        }

        public static void SetInformationHook()
        {
            hookHandler = new WinHooks(new InformationHook());
        }

        public static void SetPDFImportHook()
        {
            hookHandler = new WinHooks(new ImportPDFDlgHook());
        }

        public static void UnHook()
        {
            if (hookHandler != null)
                hookHandler.Dispose();
        }

        private static NotifyCollectionChangedEventHandler tabsChangedHandler = Tabs_CollectionChanged;
        private static OpenFirstCommandHandler openFirstHandler = new OpenFirstCommandHandler();
        private static OpenSecondCommandHandler openSecondHandler = new OpenSecondCommandHandler();
        private static EventHandler tabActivated = Tab_Activated;
        public static void AttachRibbonHook()
        {
            RibbonTab tab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.FirstOrDefault(t => t.Id == "ACAD.ID_DwgCompare");
            if (tab != null)
                AttachCompareTab(tab);
            else
            {
                RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.CollectionChanged += tabsChangedHandler;
            }
        }

        private static void Tabs_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            RibbonTab tab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.FirstOrDefault(t => t.Id == "ACAD.ID_DwgCompare");
            if (tab != null)
                AttachCompareTab(tab);
        }

        private static void AttachCompareTab(RibbonTab tab)
        {
            bool found1 = false;
            bool found2 = false;

            foreach (var panel in tab.Panels)
            {
                if (panel.FindItem("AcDWG1OpenButton", true) is RibbonButton button1)
                {
                    button1.CommandHandler = openFirstHandler;
                    found1 = true;
                }
                    
                if (panel.FindItem("AcDWG2OpenButton", true) is RibbonButton button2)
                {
                    button2.CommandHandler = openSecondHandler;
                    found2 = true;
                }
            }
            
            if (!found1 || !found2)
                tab.Activated += tabActivated;
        }

        private static void Tab_Activated(object sender, EventArgs e)
        {
            RibbonTab tab = sender as RibbonTab;
            if (tab != null)
                AttachCompareTab(tab);
        }

        public static string CompareResultFilePath { get => _compareResultFilePath; set => _compareResultFilePath = value; }
    }

    public class OpenFirstCommandHandler : ICommand
    {
        public event EventHandler CanExecuteChanged;

        // We just decide to return true always, regardless of the command parameter.
        public bool CanExecute(object parameter)
        {
            return true;
        }

        // This is the method that gets executed when our button (or other UI control) is clicked.
        public void Execute(object parameter)
        {
            string path = AcApp.GetSystemVariable("COMPAREFIRSTPATH").ToString();
            if (!ODMAManagedArx.Utils.AcadUtils.OpenFromProjectwise(path))
            {
                OpenFirstCommandHandler.NativeMethods.executeOpenFirstCommand();
            }
        }

        // This is not part of the ICommand interface.
        // But we need a way for the UI to tell us that it needs updating because
        // our CanExecute just returns true regardless.
        public void RaiseChanged()
        {
            // Why do we do this because an ICommand normally has a CanExecuteChanged EventHandler
            // that also handles this, but our CanExecute just returns true always, regardless
            // of the parameter.  So we add this to our implementation as a way
            // for our own code to raise it when needed.
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, new EventArgs());
            }
        }

        internal static class NativeMethods
        {
            [DllImport("AcVDiff.crx",
               CallingConvention = CallingConvention.StdCall)]
            public static extern void executeOpenFirstCommand();
        }
    }

    public class OpenSecondCommandHandler : ICommand
    {
        public event EventHandler CanExecuteChanged;

        // We just decide to return true always, regardless of the command parameter.
        public bool CanExecute(object parameter)
        {
            return true;
        }

        // This is the method that gets executed when our button (or other UI control) is clicked.
        public void Execute(object parameter)
        {

            string path = AcApp.GetSystemVariable("COMPARESECONDPATH").ToString();
            if (!ODMAManagedArx.Utils.AcadUtils.OpenFromProjectwise(path))
            {
                OpenSecondCommandHandler.NativeMethods.executeOpenSecondCommand();
            }
        }

        // This is not part of the ICommand interface.
        // But we need a way for the UI to tell us that it needs updating because
        // our CanExecute just returns true regardless.
        public void RaiseChanged()
        {
            // Why do we do this because an ICommand normally has a CanExecuteChanged EventHandler
            // that also handles this, but our CanExecute just returns true always, regardless
            // of the parameter.  So we add this to our implementation as a way
            // for our own code to raise it when needed.
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, new EventArgs());
            }
        }

        internal static class NativeMethods
        {
            [DllImport("AcVDiff.crx",
               CallingConvention = CallingConvention.StdCall)]
            public static extern void executeOpenSecondCommand();
        }
    }
}
