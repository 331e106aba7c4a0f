using System;
using Autodesk.AutoCAD.Runtime;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace CivilDataShortcut
{
    /// <summary>
    /// The Civil data-shortcut plug-in's start (its ARX's native start, 103_part, is not built): on the CAD host's
    /// Civil flavour it hands the data-shortcut library its DMS services, watches the windows that the host activates
    /// for the Civil export dialog (whose hook takes the export services), and adds the data-shortcut panel to the DMS
    /// ribbon once the ODMA plug-in's ribbon exists.
    /// </summary>
    public class CivilExtensionApplication : IExtensionApplication
    {
        private CivilPluginServices m_services;
        private EventHandler m_ribbonInitialised;
        private ExportServices m_exportServices;
        private ODMAManagedArx.MgdUtils.WinHooks m_exportDialogHook;

        /// <summary>The host is the Civil flavour: its PRODUCT system variable names Civil.</summary>
        internal static bool IsCivilFlavour()
        {
            string product = AcCoreApp.GetSystemVariable("PRODUCT") as string;
            return product != null && product.IndexOf("Civil", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public void Initialize()
        {
            if (!IsCivilFlavour())
                return;
            WDManager.Dms = new DmsServices();
            m_services = new CivilPluginServices();
            m_exportServices = new ExportServices();
            m_exportDialogHook = new ODMAManagedArx.MgdUtils.WinHooks(new ExportDialogHook(m_exportServices));
            ODMAManagedArx.PWRibbon ribbon = ODMAManagedArx.PWRibbon.Instance;
            if (ribbon == null)
            {
                WDManager.WriteError("Civil data shortcuts: no DMS ribbon");
                return;
            }
            if (ribbon.Initiliazed)
            {
                CivilPluginServices.Load();
                return;
            }
            m_ribbonInitialised = delegate { CivilPluginServices.Load(); };
            ribbon.RibbonInitialised += m_ribbonInitialised;
        }

        public void Terminate()
        {
            if (m_ribbonInitialised != null && ODMAManagedArx.PWRibbon.Instance != null)
                ODMAManagedArx.PWRibbon.Instance.RibbonInitialised -= m_ribbonInitialised;
            m_ribbonInitialised = null;
            if (m_exportDialogHook != null)
                m_exportDialogHook.Dispose();
            if (m_exportServices != null)
            {
                m_exportServices.Reset();
                m_exportServices.DisableHook();
            }
            m_exportDialogHook = null;
            m_exportServices = null;
            if (m_services != null)
                m_services.Terminate();
            m_services = null;
        }
    }
}
