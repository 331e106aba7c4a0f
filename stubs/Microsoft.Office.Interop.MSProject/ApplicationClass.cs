// Stand-in for Project itself (a host program, not rebuilt): a plain application that a host or a test starts. A
// project is its file's text, a line a task; a file that is no text (it holds a NUL character) or is missing is
// refused, as Project refuses a file it cannot read (FileOpenEx answers false). The host does what the user does:
// Type adds a task of its text. Saving raises ProjectBeforeSave and writes the tasks; closing raises
// ProjectBeforeClose, quitting ApplicationBeforeClose first; an export writes the tasks to the file it is given. No
// schedule, resources or views; Project's own dialogs (open, save as, the prompt to save) are not rebuilt: a command
// that would show one is cancelled, and a read-only project, which would need the save-as dialog, is not saved.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.MSProject
{
    [ProgId("MSProject.Application")]
    public class ApplicationClass : Application, Projects
    {
        const int SaveAsCommand = 748;
        readonly List<ProjectClass> m_open = new List<ProjectClass>();
        ProjectClass m_active;
        string m_caption;

        public ApplicationClass()
        {
            DisplayAlerts = true;
            CommandBars = new CommandBarsClass(Execute);
        }

        public string Version { get { return "16.0"; } }
        public string Caption
        {
            get { return m_caption ?? (m_active == null ? "" : m_active.Name + " - ") + "Project"; }
            set { m_caption = value; }
        }
        public bool Visible { get; set; }
        public bool DisplayAlerts { get; set; }
        public Projects Projects { get { return this; } }
        public Project ActiveProject { get { return m_active; } }
        public Window ActiveWindow { get { return m_active; } }
        public COMAddIns COMAddIns { get; } = new COMAddInsClass();
        public CommandBars CommandBars { get; private set; }

        public event _EProjectApp2_ProjectBeforeSaveEventHandler ProjectBeforeSave;
        public event _EProjectApp2_ProjectBeforeCloseEventHandler ProjectBeforeClose;
        public event _EProjectApp2_WindowActivateEventHandler WindowActivate;
        public event _EProjectApp2_ApplicationBeforeCloseEventHandler ApplicationBeforeClose;

        public int Count { get { return Snapshot().Length; } }
        Project Projects.this[object Index] { get { return Item(Index); } }
        public IEnumerator GetEnumerator() { return Snapshot().GetEnumerator(); }

        /// <summary>The projects open, by a copy: the add-in's timer goes through them on another thread.</summary>
        ProjectClass[] Snapshot()
        {
            lock (m_open)
                return m_open.ToArray();
        }

        ProjectClass Item(object index)
        {
            ProjectClass[] open = Snapshot();
            if (index is string)
                return open.First(p => string.Equals(p.Name, (string)index, StringComparison.OrdinalIgnoreCase));
            return open[Convert.ToInt32(index) - 1];
        }

        /// <summary>Opens the project file, which becomes the active project; false where it cannot be read.</summary>
        public bool FileOpenEx(object Name, object ReadOnly)
        {
            string path = Path.GetFullPath((string)Name);
            if (!File.Exists(path) || File.ReadAllText(path).IndexOf('\0') >= 0)
                return false;
            Show(new ProjectClass(this, path, File.ReadAllLines(path), ReadOnly is bool && (bool)ReadOnly));
            return true;
        }

        /// <summary>A new project, never saved.</summary>
        public Project Add(object DisplayProjectInfo, object Template, object FileNewDialog)
        {
            return Show(new ProjectClass(this, "Project" + (Count + 1), new string[0], false));
        }

        ProjectClass Show(ProjectClass project)
        {
            lock (m_open)
                m_open.Add(project);
            Activate(project);
            return project;
        }

        /// <summary>Closes the active project: saved with pjSave; pjPromptSave would ask the user, which is not
        /// rebuilt (not saved).</summary>
        public bool FileCloseEx(PjSaveType Save, object NoAuto, object CheckIn)
        {
            if (m_active == null)
                return false;
            return m_active.Close(Save == PjSaveType.pjSave);
        }

        /// <summary>The user saves the active project.</summary>
        public bool FileSave()
        {
            return m_active != null && m_active.Save(false);
        }

        /// <summary>Writes the active project's tasks to the file.</summary>
        public bool DocumentExport(string FileName, PjDocExportType FileType)
        {
            if (m_active == null)
                return false;
            File.WriteAllLines(FileName, m_active.Tasks);
            return true;
        }

        /// <summary>Project quits (ApplicationBeforeClose may cancel): its projects close without saving.</summary>
        public void Quit()
        {
            var info = new Info();
            ApplicationBeforeClose?.Invoke(info);
            if (info.Cancel)
                return;
            foreach (ProjectClass project in Snapshot())
                project.Close(false);
        }

        class Info : EventInfo
        {
            public bool Cancel { get; set; }
        }

        /// <summary>The Save As command asks ProjectBeforeSave with its dialog to show; the dialog is not rebuilt.</summary>
        void Execute(int id)
        {
            if (id == SaveAsCommand && m_active != null)
                BeforeSave(m_active, true);
        }

        internal void Activate(ProjectClass project)
        {
            m_active = project;
            if (project != null)
                WindowActivate?.Invoke(project);
        }

        internal bool BeforeSave(ProjectClass project, bool saveAsUI)
        {
            bool cancel = false;
            ProjectBeforeSave?.Invoke(project, saveAsUI, ref cancel);
            return !cancel;
        }

        internal bool Close(ProjectClass project)
        {
            bool cancel = false;
            ProjectBeforeClose?.Invoke(project, ref cancel);
            if (cancel)
                return false;
            lock (m_open)
                m_open.Remove(project);
            if (m_active == project)
                Activate(Snapshot().LastOrDefault());
            return true;
        }
    }

    /// <summary>A project, with its one window.</summary>
    public class ProjectClass : Project, Windows, Window
    {
        readonly ApplicationClass m_app;
        internal readonly List<string> Tasks;

        internal ProjectClass(ApplicationClass app, string fullName, string[] tasks, bool readOnly)
        {
            m_app = app;
            FullName = fullName;
            Tasks = tasks.ToList();
            ReadOnly = readOnly;
            Saved = Visible = true;
        }

        public string FullName { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(FullName); } }
        public string Path { get { return System.IO.Path.GetDirectoryName(FullName); } }
        public bool ReadOnly { get; private set; }
        public bool Saved { get; set; }
        public Windows Windows { get { return this; } }
        public void Activate() { m_app.Activate(this); }

        /// <summary>The user adds a task of the text.</summary>
        public void Type(string text)
        {
            Tasks.Add(text);
            Saved = false;
        }

        /// <summary>Writes the tasks to the project's file, after ProjectBeforeSave (which may cancel); a project
        /// never saved or read-only would take the save-as dialog, which is not rebuilt.</summary>
        internal bool Save(bool saveAsUI)
        {
            if (!m_app.BeforeSave(this, saveAsUI) || ReadOnly || Path == "")
                return false;
            File.WriteAllLines(FullName, Tasks);
            Saved = true;
            return true;
        }

        public void SaveAs(string Name, PjFileFormat Format, object Backup, object ReadOnly, object TaskInformation, object Filtered,
            object Table, object UserID, object DatabasePassWord, object FormatID, object Map, object Password,
            object WriteResPassword, object ClearBaseline, object ClearActuals)
        {
            string previous = FullName;
            bool wasReadOnly = this.ReadOnly;
            FullName = System.IO.Path.GetFullPath(Name);
            this.ReadOnly = false;
            if (!Save(false))
            {
                FullName = previous;
                this.ReadOnly = wasReadOnly;
            }
        }

        internal bool Close(bool save)
        {
            if (save && !Saved && !Save(false))
                return false;
            return m_app.Close(this);
        }

        // its window
        public int Count { get { return 1; } }
        public Window this[object Index] { get { return this; } }
        public IEnumerator GetEnumerator() { return new[] { this }.GetEnumerator(); }
        public bool Visible { get; set; }
        void Window.Close() { Close(false); }
    }
}
