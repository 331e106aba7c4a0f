// Stand-in classes of the sheet-set manager type library (Interop.ACSMCOMPONENTS24_1Lib): objects held in memory.
// A sheet set's file (.dst) is plain text: its name, new-sheet location and custom properties, then each sheet (name,
// number, layout file) followed by its custom properties, one a line, fields separated by tabs; a location in the
// set's folder or below it is kept relative to that folder, so that a copy of the set elsewhere finds its own (as the
// host's manager resolves a moved set's paths). It is read when the
// set is opened and written when a change is committed (the database unlocked, a sheet added or removed); a file that
// holds no sheet set is refused (COMException), as the host's manager refuses it, and is left as it is.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Interop.ACSMCOMPONENTS24_1Lib
{
    public class AcSmObjectId : IAcSmObjectId
    {
        private static int s_next;
        private readonly string _handle = (++s_next).ToString("X");
        public string GetHandle() { return _handle; }
    }

    public class AcSmComponentBase : IAcSmComponent
    {
        private readonly AcSmObjectId _id = new AcSmObjectId();
        private IAcSmPersist _owner;
        private string _name;
        private string _desc;
        private AcSmCustomPropertyBag _bag;

        public virtual AcSmDatabase GetDatabase() { return _owner == null ? null : _owner.GetDatabase(); }
        public IAcSmPersist GetOwner() { return _owner; }
        public void InitNew(IAcSmPersist owner) { _owner = owner; }
        public IAcSmObjectId GetObjectId() { return _id; }
        public string GetName() { return _name; }
        public void SetName(string name) { _name = name; }
        public string GetDesc() { return _desc; }
        public void SetDesc(string desc) { _desc = desc; }
        public AcSmCustomPropertyBag GetCustomPropertyBag()
        {
            if (_bag == null) { _bag = new AcSmCustomPropertyBagClass(); _bag.InitNew(this); }
            return _bag;
        }
    }

    public class AcSmCustomPropertyValueClass : AcSmComponentBase, AcSmCustomPropertyValue
    {
        private object _value;
        private PropertyFlags _flags;
        public object GetValue() { return _value; }
        public void SetValue(object value) { _value = value; }
        public PropertyFlags GetFlags() { return _flags; }
        public void SetFlags(PropertyFlags flags) { _flags = flags; }
    }

    public class AcSmCustomPropertyBagClass : AcSmComponentBase, AcSmCustomPropertyBag
    {
        private readonly Dictionary<string, AcSmCustomPropertyValue> _properties = new Dictionary<string, AcSmCustomPropertyValue>();

        public AcSmCustomPropertyValue GetProperty(string name)
        {
            AcSmCustomPropertyValue value;
            return _properties.TryGetValue(name, out value) ? value : null;
        }

        public void SetProperty(string name, AcSmCustomPropertyValue value) { _properties[name] = value; }

        public IAcSmEnumProperty GetPropertyEnumerator() { return new PropertyEnumerator(_properties.ToList()); }

        private class PropertyEnumerator : IAcSmEnumProperty
        {
            private readonly List<KeyValuePair<string, AcSmCustomPropertyValue>> _items;
            private int _next;
            public PropertyEnumerator(List<KeyValuePair<string, AcSmCustomPropertyValue>> items) { _items = items; }
            public void Next(ref string propName, ref AcSmCustomPropertyValue ppValue)
            {
                if (_next < _items.Count) { propName = _items[_next].Key; ppValue = _items[_next].Value; _next++; }
                else { propName = null; ppValue = null; }
            }
        }
    }

    public class AcSmFileReferenceClass : AcSmComponentBase, AcSmFileReference
    {
        private string _fileName;
        public string GetFileName() { return _fileName; }
        public void SetFileName(string fileName) { _fileName = fileName; }
    }

    public class AcSmAcDbLayoutReferenceClass : AcSmFileReferenceClass, AcSmAcDbLayoutReference
    {
    }

    public class AcSmAcDbBlockRecordReferenceClass : AcSmFileReferenceClass, AcSmAcDbBlockRecordReference
    {
    }

    public class AcSmSheetViewClass : AcSmComponentBase, AcSmSheetView
    {
        public IAcSmViewCategory GetCategory() { return null; }
        public IAcSmAcDbViewReference GetNamedView() { return null; }
    }

    public class AcSmSheetClass : AcSmComponentBase, AcSmSheet
    {
        private IAcSmAcDbLayoutReference _layout;
        public IAcSmAcDbLayoutReference GetLayout() { return _layout; }
        public void SetLayout(IAcSmAcDbLayoutReference layout) { _layout = layout; }
        private string _number = "";
        public string GetNumber() { return _number; }
        public void SetNumber(string number) { _number = number ?? ""; }
        public string GetTitle() { return GetName(); }
        /// <summary>
        /// Each call gives a new, empty view list, so no sheet here has views, whereas the host's
        /// sheet lists the views placed on it.
        /// </summary>
        public IAcSmSheetViews GetSheetViews() { return new SheetViews(); }
        private class SheetViews : AcSmComponentBase, IAcSmSheetViews
        {
            public IAcSmEnumSheetView GetEnumerator() { return new ViewEnumerator(); }
        }
        private class ViewEnumerator : Enumerator<AcSmSheetView>, IAcSmEnumSheetView
        {
            public ViewEnumerator() : base(new AcSmSheetView[0]) { }
        }
    }

    public class AcSmPublishOptionsClass : AcSmComponentBase, AcSmPublishOptions
    {
        private AcSmFileReference _outputDir;
        public AcSmFileReference GetDefaultOutputdir() { return _outputDir; }
        public void SetDefaultOutputdir(AcSmFileReference dir) { _outputDir = dir; }
        /// <summary>
        /// These are fixed values, not read from the .dst, whereas the host's publish options
        /// report the set's stored settings. The output folder stays null until it is set.
        /// </summary>
        public bool GetDwfType() { return false; }
        public int GetEplotFormat() { return 0; }
        public bool GetPromptForName() { return false; }
    }

    internal class Enumerator<T> where T : class
    {
        private readonly List<T> _items;
        private int _next;
        public Enumerator(IEnumerable<T> items) { _items = items.ToList(); }
        public T Next() { return _next < _items.Count ? _items[_next++] : null; }
    }

    public class AcSmSheetSetClass : AcSmComponentBase, AcSmSheetSet
    {
        private readonly List<IAcSmComponent> _components = new List<IAcSmComponent>();
        private readonly List<IAcSmFileReference> _resources = new List<IAcSmFileReference>();
        private readonly Dictionary<int, IAcSmEvents> _handlers = new Dictionary<int, IAcSmEvents>();
        private readonly AcSmPublishOptionsClass _publishOptions = new AcSmPublishOptionsClass();
        private AcSmAcDbLayoutReference _defDwtLayout;
        private IAcSmFileReference _newSheetLocation;
        private IAcSmFileReference _altPageSetups;
        private AcSmAcDbBlockRecordReference _defLabelBlk;
        private int _nextCookie;

        private class ComponentEnumerator : Enumerator<IAcSmComponent>, IAcSmEnumComponent
        {
            public ComponentEnumerator(IEnumerable<IAcSmComponent> items) : base(items) { }
        }

        private class FileReferenceEnumerator : Enumerator<IAcSmFileReference>, IAcSmEnumFileReference
        {
            public FileReferenceEnumerator(IEnumerable<IAcSmFileReference> items) : base(items) { }
        }

        private class Resources : AcSmComponentBase, IAcSmResources
        {
            private readonly List<IAcSmFileReference> _list;
            public Resources(List<IAcSmFileReference> list) { _list = list; }
            public IAcSmEnumFileReference GetEnumerator() { return new FileReferenceEnumerator(_list); }
            public void Add(IAcSmFileReference resource) { _list.Add(resource); }
        }

        public IAcSmEnumComponent GetSheetEnumerator() { return new ComponentEnumerator(_components); }
        public AcSmAcDbLayoutReference GetDefDwtLayout() { return _defDwtLayout; }
        public void SetDefDwtLayout(AcSmAcDbLayoutReference layout) { _defDwtLayout = layout; }
        public AcSmFileReference GetNewSheetLocation() { return _newSheetLocation as AcSmFileReference; }
        public void SetNewSheetLocation(IAcSmFileReference location) { _newSheetLocation = location; }
        public IAcSmFileReference GetAltPageSetups() { return _altPageSetups; }
        public void SetAltPageSetups(IAcSmFileReference pageSetups) { _altPageSetups = pageSetups; }
        public AcSmAcDbBlockRecordReference GetDefLabelBlk() { return _defLabelBlk; }
        public void SetDefLabelBlk(AcSmAcDbBlockRecordReference block) { _defLabelBlk = block; }
        /// <summary>
        /// Always false here, whereas the host's sheet set reports its stored prompt-for-template
        /// setting.
        /// </summary>
        public bool GetPromptForDwt() { return false; }
        public void GetDirectlyOwnedObjects(out object[] objects) { objects = _components.Cast<object>().ToArray(); }
        /// <summary>
        /// Null here, whereas the host's sheet set returns its callout-block collection.
        /// </summary>
        public IAcSmCalloutBlocks GetCalloutBlocks() { return null; }
        public IAcSmResources GetResources() { return new Resources(_resources); }
        public IAcSmPublishOptions GetPublishOptions() { return _publishOptions; }
        public int Register(IAcSmEvents eventHandler) { _handlers[++_nextCookie] = eventHandler; return _nextCookie; }
        public void Unregister(int cookie) { _handlers.Remove(cookie); }

        /// <summary>A sheet of the layout's drawing, added as the user adds it in the host's sheet-set manager.</summary>
        public AcSmSheet ImportSheet(IAcSmAcDbLayoutReference layout)
        {
            var sheet = new AcSmSheetClass();
            sheet.InitNew(this);
            sheet.SetName(layout.GetName());
            sheet.SetLayout(layout);
            _components.Add(sheet);
            Raise(AcSmEvent.AC_SMEVENT_SHEET_ADD, sheet);
            ((AcSmDatabaseClass)GetDatabase()).Commit();
            return sheet;
        }

        public void RemoveSheet(AcSmSheet sheet)
        {
            if (_components.Remove(sheet)) Raise(AcSmEvent.AC_SMEVENT_SHEET_DELETE, sheet);
            ((AcSmDatabaseClass)GetDatabase()).Commit();
        }

        internal void Load(AcSmSheet sheet) { sheet.InitNew(this); _components.Add(sheet); }

        private void Raise(AcSmEvent ev, IAcSmPersist comp)
        {
            foreach (IAcSmEvents handler in _handlers.Values.ToList()) handler.OnChanged(ev, comp);
        }
    }

    public class AcSmDatabaseClass : AcSmComponentBase, AcSmDatabase
    {
        private readonly AcSmSheetSetClass _sheetSet = new AcSmSheetSetClass();
        private readonly Dictionary<int, IAcSmEvents> _handlers = new Dictionary<int, IAcSmEvents>();
        private string _fileName;
        private int _locks;
        private int _nextCookie;

        public AcSmDatabaseClass() { _sheetSet.InitNew(this); }
        internal AcSmDatabaseClass(string fileName) : this()
        {
            _fileName = fileName;
            Read();
        }

        public override AcSmDatabase GetDatabase() { return this; }
        public string GetFileName() { return _fileName; }
        public AcSmSheetSet GetSheetSet() { return _sheetSet; }
        /// <summary>
        /// Only this object's own lock count is seen, so a set locked by another process still
        /// reads as unlocked here, unlike the host's manager, which reports remote and read-only
        /// locks.
        /// </summary>
        public AcSmLockStatus GetLockStatus() { return _locks > 0 ? AcSmLockStatus.AcSmLockStatus_Locked_Local : AcSmLockStatus.AcSmLockStatus_UnLocked; }
        public void LockDb(object db) { _locks++; }
        public void UnlockDb(object db, bool commit) { if (_locks > 0) _locks--; if (commit) Commit(); }
        public string GetDbVersion() { return "1.0"; }
        public int Register(IAcSmEvents eventHandler) { _handlers[++_nextCookie] = eventHandler; return _nextCookie; }
        public void Unregister(int cookie) { _handlers.Remove(cookie); }

        internal void Raise(AcSmEvent ev)
        {
            foreach (IAcSmEvents handler in _handlers.Values.ToList()) handler.OnChanged(ev, this);
        }

        /// <summary>Writes the set to its file once no lock is held; a read-only file is left as it is.</summary>
        internal void Commit()
        {
            if (_locks > 0 || _fileName == null || !File.Exists(_fileName) || (File.GetAttributes(_fileName) & FileAttributes.ReadOnly) != 0) return;
            // Only the name, new-sheet location, custom properties and sheets are written. The
            // template layout, resources, alternate page setups, label block, descriptions and
            // publish options are lost when the set is reopened, whereas the host's .dst keeps
            // them.
            var lines = new List<string> { "sheetset\t" + _sheetSet.GetName() };
            if (_sheetSet.GetNewSheetLocation() != null) lines.Add("location\t" + Relative(_sheetSet.GetNewSheetLocation().GetFileName()));
            AddProperties(lines, _sheetSet);
            IAcSmEnumComponent sheets = _sheetSet.GetSheetEnumerator();
            for (IAcSmComponent component = sheets.Next(); component != null; component = sheets.Next())
            {
                var sheet = component as AcSmSheet;
                if (sheet == null) continue;
                lines.Add("sheet\t" + sheet.GetName() + "\t" + sheet.GetNumber() + "\t" + sheet.GetLayout().GetFileName());
                AddProperties(lines, sheet);
            }
            File.WriteAllLines(_fileName, lines);
        }

        private string Relative(string path)
        {
            string folder = Path.GetDirectoryName(_fileName);
            if (string.Equals(path, folder, StringComparison.OrdinalIgnoreCase)) return ".";
            return path.StartsWith(folder + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) ? "." + path.Substring(folder.Length) : path;
        }

        private static void AddProperties(List<string> lines, IAcSmComponent component)
        {
            IAcSmEnumProperty properties = component.GetCustomPropertyBag().GetPropertyEnumerator();
            string name = null;
            AcSmCustomPropertyValue value = null;
            for (properties.Next(ref name, ref value); value != null; properties.Next(ref name, ref value))
                lines.Add("property\t" + name + "\t" + (int)value.GetFlags() + "\t" + value.GetValue());
        }

        private void Read()
        {
            IAcSmComponent owner = _sheetSet;
            if (!File.Exists(_fileName) || !File.ReadLines(_fileName).Take(1).Any(l => l.StartsWith("sheetset\t")))
                throw new COMException("The file is not a sheet set: " + _fileName, unchecked((int)0x80004005));
            foreach (string line in File.ReadAllLines(_fileName))
            {
                string[] fields = line.Split('\t');
                if (fields[0] == "sheetset" && fields.Length == 2) _sheetSet.SetName(fields[1]);
                else if (fields[0] == "location" && fields.Length == 2)
                {
                    var location = new AcSmFileReferenceClass();
                    location.SetFileName(Path.IsPathRooted(fields[1]) ? fields[1] : Path.GetFullPath(Path.Combine(Path.GetDirectoryName(_fileName), fields[1])));
                    _sheetSet.SetNewSheetLocation(location);
                }
                else if (fields[0] == "sheet" && fields.Length == 4)
                {
                    var sheet = new AcSmSheetClass();
                    _sheetSet.Load(sheet);
                    sheet.SetName(fields[1]);
                    sheet.SetNumber(fields[2]);
                    var layout = new AcSmAcDbLayoutReferenceClass();
                    // The drawing path is used as stored, and Commit writes it without making it
                    // relative, so a copied set still names the first set's drawings; the host's
                    // manager resolves a moved set's drawing paths.
                    layout.SetFileName(fields[3]);
                    sheet.SetLayout(layout);
                    owner = sheet;
                }
                else if (fields[0] == "property" && fields.Length == 4)
                {
                    var value = new AcSmCustomPropertyValueClass();
                    value.InitNew(owner.GetCustomPropertyBag());
                    value.SetFlags((PropertyFlags)int.Parse(fields[2]));
                    // Every value comes back as a string, whatever type it was set with, whereas
                    // the host's manager keeps each value's type.
                    value.SetValue(fields[3]);
                    owner.GetCustomPropertyBag().SetProperty(fields[1], value);
                }
            }
        }
    }

    // One sheet-set manager a process, as the host's: every instance shares the open sheet sets and the handlers.
    public class AcSmSheetSetMgrClass : AcSmSheetSetMgr
    {
        private static readonly List<AcSmDatabase> _open = new List<AcSmDatabase>();
        private static readonly Dictionary<int, IAcSmEvents> _handlers = new Dictionary<int, IAcSmEvents>();
        private static int _nextCookie;

        private class DatabaseEnumerator : Enumerator<AcSmDatabase>, IAcSmEnumDatabase
        {
            public DatabaseEnumerator(IEnumerable<AcSmDatabase> items) : base(items) { }
        }

        public AcSmDatabase OpenDatabase(string fileName, bool failIfAlreadyOpen)
        {
            AcSmDatabase db = FindOpenDatabase(fileName);
            if (db != null)
            {
                if (failIfAlreadyOpen) throw new InvalidOperationException("The sheet set is already open: " + fileName);
                return db;
            }
            db = new AcSmDatabaseClass(fileName);
            _open.Add(db);
            Raise(AcSmEvent.AC_SMEVENT_DATABASE_OPEN, db);
            return db;
        }

        public AcSmDatabase FindOpenDatabase(string fileName)
        {
            return _open.FirstOrDefault(d => string.Equals(d.GetFileName(), fileName, StringComparison.OrdinalIgnoreCase));
        }

        // a database tells its own handlers that it closes (the manager's handlers hear of the opening)
        public void Close(AcSmDatabase db)
        {
            if (_open.Remove(db)) ((AcSmDatabaseClass)db).Raise(AcSmEvent.AC_SMEVENT_DATABASE_CLOSE);
        }

        public void CloseAll()
        {
            foreach (AcSmDatabase db in _open.ToList()) Close(db);
        }

        public IAcSmEnumDatabase GetDatabaseEnumerator() { return new DatabaseEnumerator(_open); }
        public int Register(IAcSmEvents eventHandler) { _handlers[++_nextCookie] = eventHandler; return _nextCookie; }
        public void Unregister(int cookie) { _handlers.Remove(cookie); }

        private void Raise(AcSmEvent ev, IAcSmPersist comp)
        {
            foreach (IAcSmEvents handler in _handlers.Values.ToList()) handler.OnChanged(ev, comp);
        }
    }
}
