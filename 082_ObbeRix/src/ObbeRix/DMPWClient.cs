using System;
using System.Runtime.InteropServices;
using System.Resources;
using WelriLia;

namespace ObbeRix
{
    public class DMPWClient
    {
        public static VTolerantResourceManager LocalizedResourceManager()
        {
            if (s_resmgr == null) {
                s_resmgr = new VTolerantResourceManager("ObbeRix.DesignerPane", "ObbeRix.LocalizedStrings", System.Reflection.Assembly.GetExecutingAssembly());
                s_resmgr.SetCulture(DranoTo.KNSystem.CultureCode);
                }
            return (s_resmgr);
        }

        protected static VTolerantResourceManager s_resmgr = null;

        /// <summary>The plug-in's start of its pane (native: the pane control it registers with the DMS client at login,
        /// which the client creates in its window): the designer pane, filling the place the client gives it, and the
        /// pane that the plug-in's classes reach (Module1.GetDesignPaneObject).</summary>
        public static DesignerPane CreateDesignerPane(System.Windows.Forms.Control place)
        {
            // the pane's blocks stand for the client's documents: an object's type is, by default, the plug-in's
            // document linker's, as the DM tables hold it
            DranoTo.KNSystem.DefaultLegacyObjectType = new DranoTo.KNSystem().GetApplicationLinkers().GetLegacyTypeForLinker(new PWDocLinker().GetLinkerName());
            DesignerPane pane = new DesignerPane();
            pane.Dock = System.Windows.Forms.DockStyle.Fill;
            place.Controls.Add(pane);
            Module1.SetDesignPaneObject(pane);
            return pane;
        }


    }

    public class CancellableEventArgs: EventArgs {
        public bool Cancel
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return m_cancel; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { m_cancel = value; }
        }

        bool m_cancel;
    }
}
