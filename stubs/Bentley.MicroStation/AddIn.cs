// Stand-in for MicroStation's add-in framework (Bentley.MicroStation): the add-in base class that MicroStation
// starts (Run), its attribute, the event raised when a design file opens or closes, the host's COM application and
// main window. The host (a test, or whoever stands in for MicroStation) starts the add-in with Load, reports files and
// sends key-ins (Keyin), which the add-in's key-in table resolves.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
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

        /// <summary>
        /// Runs a key-in typed at MicroStation's key-in field: the handler of the add-in's key-in table (the resource
        /// that its AddIn attribute's KeyinTree names) whose key-in words begin the typed text gets the rest of it.
        /// False when no handler takes it.
        /// </summary>
        public bool Keyin(string keyin)
        {
            AddInAttribute attribute = (AddInAttribute)GetType().GetCustomAttributes(typeof(AddInAttribute), false).FirstOrDefault();
            if (null == attribute || null == attribute.KeyinTree)
                return false;
            XDocument tree;
            using (Stream stream = GetType().Assembly.GetManifestResourceStream(attribute.KeyinTree))
            {
                if (null == stream)
                    return false;
                tree = XDocument.Load(stream);
            }
            string[] typed = keyin.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (XElement handler in tree.Descendants().Where(e => e.Name.LocalName == "KeyinHandler"))
            {
                string[] words = ((string)handler.Attribute("Keyin")).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length > typed.Length || words.Where((w, i) => !string.Equals(w, typed[i], StringComparison.OrdinalIgnoreCase)).Any())
                    continue;
                string function = (string)handler.Attribute("Function");
                Type type = GetType().Assembly.GetType(function.Substring(0, function.LastIndexOf('.')), true);
                type.GetMethod(function.Substring(function.LastIndexOf('.') + 1), BindingFlags.Public | BindingFlags.Static)
                    .Invoke(null, new object[] { string.Join(" ", typed.Skip(words.Length)) });
                return true;
            }
            return false;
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
