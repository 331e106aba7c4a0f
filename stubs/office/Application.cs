// What the stand-ins of the Office applications (host programs, not rebuilt: stubs/Microsoft.Office.Interop.*) share:
// the list of COM add-ins that the application loaded, which its host fills, and its menu bars, whose buttons run
// the application's own commands by their ids.
namespace Microsoft.Office.Core
{
    using System;
    using System.Collections;
    using System.Collections.Generic;

    /// <summary>The add-ins the application loaded; Item finds one by its ProgId or its 1-based number.</summary>
    public class COMAddInsClass : List<COMAddIn>, COMAddIns
    {
        public COMAddIn Item(ref object Index)
        {
            string progId = Index as string;
            return progId == null ? this[Convert.ToInt32(Index) - 1] : Find(a => a.ProgId == progId);
        }
    }

    /// <summary>The application's menu bars: any bar holds every built-in command, and a button found by a command's
    /// id runs the command through the application (which does what it knows of it).</summary>
    public class CommandBarsClass : CommandBars, CommandBar
    {
        readonly Action<int> m_execute;

        public CommandBarsClass(Action<int> execute) { m_execute = execute; }

        public CommandBar this[object Index] { get { return this; } }
        public CommandBarControls Controls { get { return null; } }
        public IEnumerator GetEnumerator() { return new[] { this }.GetEnumerator(); }

        public CommandBarControl FindControl(object Type, object Id, object Tag, object Visible, object Recursive)
        {
            return new Button(m_execute, Convert.ToInt32(Id));
        }

        class Button : CommandBarButton
        {
            readonly Action<int> m_execute;
            readonly int m_id;

            public Button(Action<int> execute, int id) { m_execute = execute; m_id = id; Enabled = true; }

            public bool Enabled { get; set; }
            public string Caption { get; set; }
            public string Tag { get; set; }
            public void Execute() { m_execute(m_id); }
            public void Delete(object Temporary) { }
            public event _CommandBarButtonEvents_ClickEventHandler Click;
        }
    }
}
