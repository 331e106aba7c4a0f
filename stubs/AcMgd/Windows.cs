// Stand-in for the CAD host's user interface (Autodesk.AutoCAD.ApplicationServices.Application, Windows, Ribbon,
// Internal): a host with no screen; palettes, the ribbon, its drawing tabs and the loaded menu groups are held in memory.
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.ApplicationServices
{
    /// <summary>A loaded menu (customization) group, as the host's automation object shows it.</summary>
    public class MenuGroup
    {
        public MenuGroup(string menuFilename) { MenuFilename = menuFilename; }
        public string MenuFilename { get; private set; }
        public bool IsLoaded { get; private set; } = true;
        public void Unload() { IsLoaded = false; Application.LoadedMenuGroups.Remove(this); }
    }

    /// <summary>The loaded menu groups (late-bound automation collection: Count, Item(i)).</summary>
    public class MenuGroups
    {
        public int Count { get { return Application.LoadedMenuGroups.Count; } }
        public MenuGroup Item(int index) { return Application.LoadedMenuGroups[index]; }
    }

    public static class Application
    {
        internal static readonly List<MenuGroup> LoadedMenuGroups = new List<MenuGroup>();
        static readonly MenuGroups s_menuGroups = new MenuGroups();

        public static DocumentCollection DocumentManager { get { return Core.Application.DocumentManager; } }
        public static object MenuGroups { get { return s_menuGroups; } }
        public static object GetSystemVariable(string name) { return Core.Application.GetSystemVariable(name); }

        /// <summary>Loads a menu group, as the host does from its settings.</summary>
        public static MenuGroup LoadMenuGroup(string menuFilename)
        {
            var group = new MenuGroup(menuFilename);
            LoadedMenuGroups.Add(group);
            return group;
        }
    }

    public static class DocumentCollectionExtension
    {
        /// <summary>Opens a drawing: a document of that name holding the drawing read from the file.</summary>
        public static Document Open(this DocumentCollection documents, string fileName, bool forReadOnly)
        {
            if (!File.Exists(fileName)) throw new FileNotFoundException("Drawing not found", fileName);
            var database = new Autodesk.AutoCAD.DatabaseServices.Database(false, true);
            database.ReadDwgFile(fileName, FileShare.ReadWrite, true, "");
            return documents.Add(new Document(fileName, database) { IsReadOnly = forReadOnly });
        }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    [Flags]
    public enum DockSides { None = 0, Left = 0x1000, Right = 0x2000, Top = 0x4000, Bottom = 0x8000 }

    [Flags]
    public enum PaletteSetStyles
    {
        ShowPropertiesMenu = 2, ShowAutoHideButton = 4, ShowCloseButton = 8, Snappable = 32, ShowTabForSingle = 64,
        UsePaletteNameAsTitleForSingle = 128, NameEditable = 16
    }

    public class PalettePersistEventArgs : EventArgs
    {
        public PalettePersistEventArgs(IConfigurationSection configurationSection) { ConfigurationSection = configurationSection; }
        public IConfigurationSection ConfigurationSection { get; private set; }
    }

    public delegate void PalettePersistEventHandler(object sender, PalettePersistEventArgs e);

    /// <summary>A dockable palette set: its palettes are kept, not shown.</summary>
    public class PaletteSet
    {
        public PaletteSet(string name) { Name = name; Palettes = new List<KeyValuePair<string, object>>(); }
        public PaletteSet(string name, Guid toolId) : this(name) { ToolId = toolId; }
        public string Name { get; set; }
        public Guid ToolId { get; private set; }
        public bool Visible { get; set; }
        public PaletteSetStyles Style { get; set; }
        public System.Drawing.Size MinimumSize { get; set; }
        public DockSides DockEnabled { get; set; }
        public System.Drawing.Icon Icon { get; set; }
        public List<KeyValuePair<string, object>> Palettes { get; private set; }
        public event PalettePersistEventHandler Load;
        public event PalettePersistEventHandler Save;

        public void Add(string name, System.Windows.Forms.Control control) { Palettes.Add(new KeyValuePair<string, object>(name, control)); }

        /// <summary>The host saves its palettes' state (on exit).</summary>
        public void RaiseSave(IConfigurationSection section) { if (Save != null) Save(this, new PalettePersistEventArgs(section)); }
        public void RaiseLoad(IConfigurationSection section) { if (Load != null) Load(this, new PalettePersistEventArgs(section)); }
    }
}

namespace Autodesk.AutoCAD.Ribbon
{
    using Autodesk.Windows;

    /// <summary>A ribbon button that runs a menu macro.</summary>
    public class RibbonCommandButton : RibbonButton
    {
        public string MenuMacroId { get; set; }
    }

    public class RibbonPaletteSet
    {
        public RibbonPaletteSet() { RibbonControl = new RibbonControl(); DocumentSwitchControl = new Autodesk.AutoCAD.UserControls.DocumentSwitchControl(); }
        public RibbonControl RibbonControl { get; private set; }
        public Autodesk.AutoCAD.UserControls.DocumentSwitchControl DocumentSwitchControl { get; private set; }
    }

    public static class RibbonServices
    {
        public static RibbonPaletteSet RibbonPaletteSet { get; private set; }
        public static event EventHandler RibbonPaletteSetCreated;

        /// <summary>The host creates its ribbon (at start-up, or when the ribbon is first shown).</summary>
        public static RibbonPaletteSet CreateRibbonPaletteSet()
        {
            RibbonPaletteSet = new RibbonPaletteSet();
            if (RibbonPaletteSetCreated != null) RibbonPaletteSetCreated(null, EventArgs.Empty);
            return RibbonPaletteSet;
        }
    }
}

namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        /// <summary>Activates the document whose window has the handle.</summary>
        public static void ActivateDocument(IntPtr hwnd)
        {
            foreach (Document doc in Application.DocumentManager)
                if (doc.Window.Handle == hwnd) { Application.DocumentManager.MdiActiveDocument = doc; return; }
        }

        /// <summary>Zooms the view to the selected objects: the stand-in draws nothing.</summary>
        public static void ZoomObjects(bool selectedOnly) { }
    }

    public delegate void ColorThemeChangedEventHandler(object sender, EventArgs e);

    public class ActiveThemeColor
    {
        static readonly ActiveThemeColor s_instance = new ActiveThemeColor();
        public static ActiveThemeColor Instance() { return s_instance; }
        public event ColorThemeChangedEventHandler ColorThemeChanged;
        public void RaiseColorThemeChanged() { if (ColorThemeChanged != null) ColorThemeChanged(this, EventArgs.Empty); }
    }

    /// <summary>The host's Blocks palette.</summary>
    public class BlocksPalette
    {
        static readonly BlocksPalette s_instance = new BlocksPalette();
        public static BlocksPalette Instance { get { return s_instance; } }

        /// <summary>Re-binds the palette's ribbon commands after the ribbon changed.</summary>
        public void OverloadRibbonCommands() { }
    }
}

namespace Autodesk.AutoCAD.Internal.Windows
{
    public class ToolTipData
    {
        public object BasicContent { get; set; }
    }

    public class RibbonMenuMacro
    {
        public RibbonMenuMacro() { ToolTipData = new ToolTipData(); }
        public ToolTipData ToolTipData { get; private set; }
    }
}

namespace Autodesk.AutoCAD.UserControls
{
    using Autodesk.AutoCAD.ViewModel.DocumentSwitch;

    /// <summary>The drawing tabs: a tab (its window data) for each drawing that the host opens.</summary>
    public class DocumentSwitchControl
    {
        private readonly System.Windows.Controls.TabControl tabDrawings = new System.Windows.Controls.TabControl();

        public DocumentSwitchControl()
        {
            foreach (Document doc in Application.DocumentManager)
                tabDrawings.Items.Add(new DrawingWindowData(doc));
            Application.DocumentManager.DocumentCreated += DocumentCreated;
        }

        private void DocumentCreated(object sender, DocumentCollectionEventArgs e) { tabDrawings.Items.Add(new DrawingWindowData(e.Document)); }

        /// <summary>The tabs, as the host shows them.</summary>
        public IEnumerable<DrawingWindowData> Tabs { get { foreach (object tab in tabDrawings.Items) yield return (DrawingWindowData)tab; } }
    }
}

namespace Autodesk.AutoCAD.ViewModel.DocumentSwitch
{
    using System.Windows.Input;

    /// <summary>A drawing window's data: the commands of its tab's menu, the host's own unless they are replaced.</summary>
    public class WindowData
    {
        private ICommand mOpenFileLocationCommand;
        private ICommand mCopyFullFilePathCommand;

        protected WindowData(Document doc)
        {
            mOpenFileLocationCommand = new TabCommand(delegate { Console.WriteLine("file location " + Path.GetDirectoryName(doc.Name)); });
            mCopyFullFilePathCommand = new TabCommand(delegate { System.Windows.Clipboard.SetText(doc.Name); });
        }

        public ICommand OpenFileLocationCommand { get { return mOpenFileLocationCommand; } }
        public ICommand CopyFullFilePathCommand { get { return mCopyFullFilePathCommand; } }

        private class TabCommand : ICommand
        {
            private readonly Action<object> _execute;
            public TabCommand(Action<object> execute) { _execute = execute; }
            public event EventHandler CanExecuteChanged { add { } remove { } }
            public bool CanExecute(object parameter) { return true; }
            public void Execute(object parameter) { _execute(parameter); }
        }
    }

    /// <summary>A drawing's tab: its document and tooltip (the drawing's path).</summary>
    public class DrawingWindowData : WindowData
    {
        public DrawingWindowData(Document doc) : base(doc) { Doc = doc; Tooltip = doc.Name; }
        public Document Doc { get; private set; }
        public string Tooltip { get; set; }
    }
}
namespace Autodesk.AutoCAD.Internal.MgdApplicationServices { internal class NamespaceHolder { } }
namespace Autodesk.AutoCAD.Windows.Data { internal class NamespaceHolder { } }
