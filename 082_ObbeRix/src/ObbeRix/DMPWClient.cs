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
