// Stand-in for the CAD host's drawing database (Autodesk.AutoCAD.DatabaseServices, Runtime): a plain in-memory
// drawing (block table, block table records, text and table entities) so that the plug-in's code can run. Its
// drawing file is plain text, one line a block table record (its name and xref path), a block reference in the
// record above (its block name) or an attribute of the reference above (its tag and text), fields separated by
// tabs; the other entities are not kept in the file.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Autodesk.AutoCAD.Runtime
{
    public class RXObject : IDisposable
    {
        public virtual void Dispose() { }
    }

    public class RXClass : RXObject
    {
        public string Name { get; private set; }
        public RXClass(string name) { Name = name; }
        /// <summary>
        /// Builds a new class named after the .NET type, such as MText, on each call; AutoCAD
        /// returns its registered class, whose Name reads like AcDbMText.
        /// </summary>
        public static RXClass GetClass(Type type) { return new RXClass(type.Name); }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.Runtime;

    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

    public enum DwgVersion { Current = 33 }

    public struct Handle
    {
        public Handle(long value) { Value = value; }
        public long Value { get; private set; }
        public override string ToString() { return Value.ToString("X", CultureInfo.InvariantCulture); }
    }

    public struct ObjectId
    {
        internal DBObject Target;
        internal ObjectId(DBObject target) { Target = target; }
        public static ObjectId Null { get { return new ObjectId(); } }
        public bool IsNull { get { return Target == null; } }
        public Handle Handle { get { return Target == null ? new Handle() : Target.Handle; } }
        public Database Database { get { return Target == null ? null : Target.Database; } }
        public RXClass ObjectClass { get { return Target == null ? null : RXClass.GetClass(Target.GetType()); } }
        /// <summary>
        /// Returns the object whatever the mode and with no transaction; AutoCAD's opens it through
        /// the top transaction and throws when none is active.
        /// </summary>
        public DBObject GetObject(OpenMode mode) { return Target; }
        public static bool operator ==(ObjectId a, ObjectId b) { return ReferenceEquals(a.Target, b.Target); }
        public static bool operator !=(ObjectId a, ObjectId b) { return !(a == b); }
        public override bool Equals(object obj) { return obj is ObjectId && this == (ObjectId)obj; }
        public override int GetHashCode() { return Target == null ? 0 : Target.GetHashCode(); }
    }

    public class DBObject : RXObject
    {
        public ObjectId ObjectId { get { return new ObjectId(this); } }
        public Handle Handle { get; internal set; }
        public Database Database { get; internal set; }
        /// <summary>
        /// Does nothing here; AutoCAD's turns an object opened for read into one open for write.
        /// </summary>
        public void UpgradeOpen() { }
    }

    public class Entity : DBObject
    {
    }

    /// <summary>Multi-line text: Contents holds the text with its escapes (\\ for a backslash), Text the plain text.</summary>
    public class MText : Entity
    {
        public string Contents { get; set; }
        /// <summary>
        /// Only the \\ escape is undone here; AutoCAD's Text drops all formatting codes as well.
        /// </summary>
        public string Text { get { return Contents == null ? null : Contents.Replace(@"\\", @"\"); } }
    }

    public class Cell
    {
        public string TextString { get; set; }
    }

    public class CellRange
    {
        private readonly Table _table;
        internal CellRange(Table table) { _table = table; }
        public Cell this[int row, int column] { get { return _table.CellAt(row, column); } }
    }

    public class RowsCollection
    {
        internal int Size;
        public int Count { get { return Size; } }
    }

    public class ColumnsCollection
    {
        internal int Size;
        public int Count { get { return Size; } }
    }

    public class Table : Entity
    {
        private Cell[,] _cells = new Cell[0, 0];
        public Table() { Rows = new RowsCollection(); Columns = new ColumnsCollection(); Cells = new CellRange(this); }
        public string Name { get; set; }
        public RowsCollection Rows { get; private set; }
        public ColumnsCollection Columns { get; private set; }
        public CellRange Cells { get; private set; }

        public void SetSize(int rows, int columns)
        {
            _cells = new Cell[rows, columns];
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < columns; c++)
                    _cells[r, c] = new Cell { TextString = "" };
            Rows.Size = rows;
            Columns.Size = columns;
        }

        internal Cell CellAt(int row, int column) { return _cells[row, column]; }
    }

    public class BlockTableRecord : DBObject, IEnumerable
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        private readonly List<ObjectId> _entities = new List<ObjectId>();

        public string Name { get; set; }
        public bool IsAnonymous { get { return Name != null && Name.StartsWith("*"); } }
        public bool IsLayout { get { return Name != null && (Name.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) || Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)); } }
        public bool IsDependent { get { return Name != null && Name.Contains("|"); } }
        public bool IsDynamicBlock { get; set; }
        public bool IsFromExternalReference { get; set; }
        public bool IsFromOverlayReference { get; set; }
        public string PathName { get; set; }

        public ObjectId AppendEntity(Entity entity)
        {
            Database.Register(entity);
            _entities.Add(entity.ObjectId);
            return entity.ObjectId;
        }

        public IEnumerator GetEnumerator() { return _entities.GetEnumerator(); }
    }

    /// <summary>An insert of a block (a title block); its attributes are held with it.</summary>
    public class BlockReference : Entity
    {
        public string Name { get; set; }
        public AttributeCollection AttributeCollection { get; } = new AttributeCollection();

        public ObjectId AppendAttribute(AttributeReference attribute)
        {
            Database.Register(attribute);
            AttributeCollection.Add(attribute.ObjectId);
            return attribute.ObjectId;
        }
    }

    public class AttributeCollection : List<ObjectId>
    {
    }

    public class AttributeReference : Entity
    {
        public string Tag { get; set; }
        public string TextString { get; set; }
    }

    public class BlockTable : DBObject, IEnumerable
    {
        private readonly List<BlockTableRecord> _records = new List<BlockTableRecord>();

        public ObjectId Add(BlockTableRecord record)
        {
            Database.Register(record);
            _records.Add(record);
            return record.ObjectId;
        }

        public bool Has(string name) { return _records.Any(r => string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase)); }

        public ObjectId this[string name]
        {
            // A missing name throws InvalidOperationException from First here, where AutoCAD
            // throws its own runtime exception.
            get { return _records.First(r => string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase)).ObjectId; }
        }

        public IEnumerator GetEnumerator() { return _records.Select(r => r.ObjectId).ToList().GetEnumerator(); }
    }

    /// <summary>A named-object dictionary (the layouts of a drawing).</summary>
    public class DBDictionary : DBObject
    {
        private readonly Dictionary<string, ObjectId> _entries = new Dictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);
        public bool Contains(string name) { return _entries.ContainsKey(name); }
        public ObjectId GetAt(string name) { ObjectId id; return _entries.TryGetValue(name, out id) ? id : ObjectId.Null; }
        public ObjectId SetAt(string name, DBObject value) { Database.Register(value); _entries[name] = value.ObjectId; return value.ObjectId; }
    }

    public class Transaction : IDisposable
    {
        /// <summary>
        /// Ignores the mode and hands out the object itself, so every change takes effect at once.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode) { return id.Target; }
        public T GetObject<T>(ObjectId id, OpenMode mode) where T : DBObject { return id.Target as T; }
        /// <summary>
        /// Does nothing here, since objects join the database when appended; AutoCAD's adds the
        /// object to the transaction so that Abort discards it.
        /// </summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { }
        public void Commit() { }
        /// <summary>
        /// Undoes nothing here; AutoCAD's Abort rolls back every change made in the transaction.
        /// </summary>
        public void Abort() { }
        public void Dispose() { }
    }

    public class TransactionManager
    {
        public Transaction StartTransaction() { return new Transaction(); }
    }

    /// <summary>A drawing: a block table with model space and one paper space layout.</summary>
    public class Database : IDisposable
    {
        private readonly Dictionary<long, DBObject> _objects = new Dictionary<long, DBObject>();
        private long _nextHandle = 0x10;

        public Database() : this(true, true) { }

        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager();
            var blockTable = new BlockTable();
            Register(blockTable);
            BlockTableId = blockTable.ObjectId;
            var layouts = new DBDictionary();
            Register(layouts);
            LayoutDictionaryId = layouts.ObjectId;
            if (buildDefaultDrawing)
            {
                blockTable.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
                blockTable.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
                layouts.SetAt("Model", new DBObject());
                layouts.SetAt("Layout1", new DBObject());
            }
        }

        public string Filename { get; set; }
        public ObjectId BlockTableId { get; private set; }
        public ObjectId LayoutDictionaryId { get; private set; }
        public TransactionManager TransactionManager { get; private set; }

        internal void Register(DBObject obj)
        {
            if (obj.Database == this) return;
            obj.Database = this;
            obj.Handle = new Handle(_nextHandle++);
            _objects[obj.Handle.Value] = obj;
        }

        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier)
        {
            ObjectId id;
            // Both createIfNotFound and identifier are ignored.
            if (!TryGetObjectId(objHandle, out id)) throw new ArgumentException("No object with the handle " + objHandle);
            return id;
        }

        public bool TryGetObjectId(Handle handle, out ObjectId id)
        {
            DBObject obj;
            id = _objects.TryGetValue(handle.Value, out obj) ? obj.ObjectId : ObjectId.Null;
            return obj != null;
        }

        /// <summary>Reads a drawing file into this database (made without its default drawing); a drawing lacks no
        /// model space or paper space after it, and has the layouts of the spaces its file holds (Model, and Layout1
        /// where it holds paper space).</summary>
        public void ReadDwgFile(string fileName, FileShare fileSharing, bool allowCPConversion, string password)
        {
            // fileSharing, allowCPConversion and password are ignored.
            var table = (BlockTable)BlockTableId.Target;
            BlockTableRecord record = null;
            BlockReference block = null;
            foreach (string line in File.ReadAllLines(fileName))
            {
                string[] fields = line.Split('\t');
                if (fields[0] == "record" && fields.Length == 3)
                {
                    record = new BlockTableRecord { Name = fields[1], PathName = fields[2], IsFromExternalReference = fields[2].Length > 0 };
                    table.Add(record);
                }
                else if (fields[0] == "insert" && fields.Length == 2 && record != null)
                {
                    block = new BlockReference { Name = fields[1] };
                    record.AppendEntity(block);
                }
                else if (fields[0] == "attribute" && fields.Length == 3 && block != null)
                    block.AppendAttribute(new AttributeReference { Tag = fields[1], TextString = fields[2] });
            }
            var layouts = (DBDictionary)LayoutDictionaryId.Target;
            foreach (string layout in table.Has(BlockTableRecord.PaperSpace) ? new[] { "Model", "Layout1" } : new[] { "Model" })
                if (!layouts.Contains(layout))
                    layouts.SetAt(layout, new DBObject());
            foreach (string space in new[] { BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace })
                if (!table.Has(space))
                    table.Add(new BlockTableRecord { Name = space });
            Filename = fileName;
        }

        /// <summary>Writes the drawing's block table records, block references and attributes to the file.</summary>
        public void SaveAs(string fileName, DwgVersion version)
        {
            // version is ignored; the file is written as text whatever version is asked.
            var lines = new List<string>();
            foreach (ObjectId recordId in (BlockTable)BlockTableId.Target)
            {
                var record = (BlockTableRecord)recordId.Target;
                lines.Add("record\t" + record.Name + "\t" + (record.IsFromExternalReference ? record.PathName : ""));
                foreach (ObjectId entityId in record)
                {
                    var block = entityId.Target as BlockReference;
                    if (block == null)
                        continue;
                    lines.Add("insert\t" + block.Name);
                    foreach (ObjectId attributeId in block.AttributeCollection)
                    {
                        var attribute = (AttributeReference)attributeId.Target;
                        lines.Add("attribute\t" + attribute.Tag + "\t" + attribute.TextString);
                    }
                }
            }
            File.WriteAllLines(fileName, lines);
            Filename = fileName;
        }

        public void Dispose() { }
    }

    /// <summary>The layouts of the current drawing: the current one by name and by id.</summary>
    public class LayoutManager
    {
        static readonly LayoutManager s_current = new LayoutManager { CurrentLayout = "Model" };
        private readonly Dictionary<string, ObjectId> _ids = new Dictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);
        public static LayoutManager Current { get { return s_current; } }
        public string CurrentLayout { get; set; }

        /// <summary>Id of a layout the manager has switched to; Null for the others.</summary>
        public ObjectId GetLayoutId(string name) { ObjectId id; return _ids.TryGetValue(name, out id) ? id : ObjectId.Null; }

        public void SetCurrentLayoutId(ObjectId layoutId)
        {
            foreach (var entry in _ids) if (entry.Value == layoutId) { CurrentLayout = entry.Key; return; }
            // An id the manager has not seen gets its handle in hex as the layout name, where
            // AutoCAD's CurrentLayout gives the layout's own name.
            CurrentLayout = layoutId.Handle.ToString();
            _ids[CurrentLayout] = layoutId;
        }
    }
}

namespace Autodesk.AutoCAD.Geometry { internal class NamespaceHolder { } }
namespace Autodesk.AutoCAD.Colors { internal class NamespaceHolder { } }
namespace Autodesk.AutoCAD.GraphicsInterface { internal class NamespaceHolder { } }
