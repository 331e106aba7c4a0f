using System;
using System.Windows.Forms;
using Autodesk.AutoCAD.Runtime;

#if IDWG2013
using bdSDK = GrxCAD.DatabaseServices;
#else
using bdSDK = Autodesk.AutoCAD.DatabaseServices;
#endif

using Autodesk.AutoCAD.ApplicationServices;

namespace ODMAManagedArx.MgdUtils
{
    public interface IHook
    {
        void ProcessWindow(IntPtr hwnd);
        ODMAManagedArx.MgdUtils.WinHooks WinHook { get; set; }
    }

    public interface IUnhookHandler
    {
        void OnUnhook();
    }
}
