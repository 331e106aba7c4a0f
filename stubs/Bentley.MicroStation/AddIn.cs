// Stand-in for MicroStation's add-in framework (Bentley.MicroStation): the add-in base class that MicroStation
// starts (Run), its attribute, the event raised when a design file opens or closes, the host's COM application and
// main window. The host (a test, or whoever stands in for MicroStation) starts the add-in with Load and reports files.
using System;
using System.Windows.Forms;

namespace Bentley.MicroStation
{
    /// <summary>Names an add-in's MDL task and its key-in table.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class AddInAttribute : Attribute
    {
        public string MdlTaskID { get; set; }

        public string KeyinTree { get; set; }
    }

    /// <summary>An add-in that MicroStation loads: it starts in Run and hears of design files opening and closing.</summary>
    public abstract class AddIn
    {
        protected AddIn(IntPtr mdlDesc)
        {
        }

        public delegate void NewDesignFileEventHandler(AddIn sender, NewDesignFileEventArgs eventArgs);

        public event NewDesignFileEventHandler NewDesignFileEvent;

        protected abstract int Run(string[] commandLine);

        /// <summary>Starts the add-in as MicroStation does when it loads it.</summary>
        public int Load(string[] commandLine)
        {
            return Run(commandLine);
        }

        /// <summary>Tells the add-in that a design file opened or is about to close.</summary>
        public void RaiseNewDesignFile(NewDesignFileEventArgs.When whenCode, string fileName)
        {
            NewDesignFileEventHandler handler = NewDesignFileEvent;
            if (null != handler)
                handler(this, new NewDesignFileEventArgs(whenCode, fileName));
        }

        public class NewDesignFileEventArgs : EventArgs
        {
            public enum When
            {
                BeforeDesignFileClose,
                AfterDesignFileOpen,
            }

            public NewDesignFileEventArgs(When whenCode, string name)
            {
                WhenCode = whenCode;
                Name = name;
            }

            public When WhenCode { get; private set; }

            public string Name { get; private set; }
        }
    }

    /// <summary>MicroStation's main window (no window here: a zero handle).</summary>
    public class MicroStationWin32 : IWin32Window
    {
        public IntPtr Handle
        {
            get { return IntPtr.Zero; }
        }
    }
}

namespace Bentley.MicroStation.InteropServices
{
    /// <summary>The host's automation objects.</summary>
    public static class Utilities
    {
        /// <summary>The running MicroStation's application object (set by whoever stands in for the host).</summary>
        public static Bentley.Interop.MicroStationDGN.Application ComApp { get; set; }
    }
}
