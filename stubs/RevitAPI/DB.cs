// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.DB): a document holds its elements in memory (the host
// adds them); transactions, parameters (a text one takes Set, another SetValueString), model paths, SaveAs (which writes the file: the title, then a line
// "<RevitLink|CADLink>\t<path>\t<unique id>" a link, read back with its unique id when the file is opened), exports
// (empty files) and CAD files linked or imported (their content not read); linking changes the document. Only the
// members that built code calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Each document numbers its elements from 1 upward and keeps them in memory, while
    /// transactions only record a status, and closing, collecting and reloading run without the
    /// host's checks.
    /// </summary>
    public enum ViewType { Undefined, FloorPlan, CeilingPlan, Elevation, ThreeD, Schedule, DrawingSheet, ProjectBrowser, Report, DraftingView, Legend, EngineeringPlan, AreaPlan, Section, Detail, Walkthrough, Rendering, Internal }
    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed }
    public enum CheckoutStatus { OwnedByCurrentUser, OwnedByOtherUser, NotOwned }

    public enum StorageType { None, Integer, Double, String, ElementId }

    public class ElementId : IEquatable<ElementId>
    {
        public ElementId(int id) { IntegerValue = id; }
        public int IntegerValue { get; }
        internal static readonly ElementId Invalid = new ElementId(-1);
        public bool Equals(ElementId other) => other is object && other.IntegerValue == IntegerValue;
        public override bool Equals(object obj) => Equals(obj as ElementId);
        public override int GetHashCode() => IntegerValue;
        public override string ToString() => IntegerValue.ToString();
        public static bool operator ==(ElementId a, ElementId b) => ReferenceEquals(a, b) || (a is object && a.Equals(b));
        public static bool operator !=(ElementId a, ElementId b) => !(a == b);
    }

    public class Element
    {
        public Document Document { get; internal set; }
        public ElementId Id { get; internal set; } = ElementId.Invalid;
        public virtual string Name { get; set; }
        public Category Category { get; set; }
        public ParameterSet Parameters { get; } = new ParameterSet();
        public ElementId GetTypeId() => typeId ?? ElementId.Invalid;
        internal ElementId typeId;
        public bool IsValidObject => Document == null || Document.GetElement(Id) == this;
        /// <summary>The element's extent (set by the host for elements that have one).</summary>
        public BoundingBoxXYZ get_BoundingBox(View view) => BoundingBox;
        public BoundingBoxXYZ BoundingBox { get; set; }
        public string UniqueId => uniqueId ?? (Document?.UniqueKey ?? Guid.Empty) + "-" + Id.IntegerValue.ToString("x8");
        /// <summary>The unique id the element had when its file was saved (read back when the file is opened).</summary>
        internal string uniqueId;
    }

    public class ElementType : Element
    {
    }

    public class Category
    {
        public string Name { get; set; }
        public ElementId Id { get; set; } = ElementId.Invalid;
    }

    public class CategorySet : IEnumerable
    {
        readonly List<Category> items = new List<Category>();
        public bool Insert(Category category) { if (items.Contains(category)) return false; items.Add(category); return true; }
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ElementSet : IEnumerable
    {
        readonly List<Element> items = new List<Element>();
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public bool Insert(Element element) { if (element == null || items.Contains(element)) return false; items.Add(element); return true; }
        public int Size => items.Count;
    }

    /// <summary>A group of elements.</summary>
    public class Group : Element
    {
    }

    public class Definition
    {
        public string Name { get; set; }
    }

    public class Parameter
    {
        public Parameter(Definition definition) { Definition = definition; }
        public Definition Definition { get; }
        public bool IsReadOnly { get; set; }
        public bool HasValue => value != null;
        string value;
        public string AsString() => value;
        public string AsValueString() => value;
        public StorageType StorageType { get; set; } = StorageType.String;
        public bool Set(string v) { if (IsReadOnly || StorageType != StorageType.String) return false; value = v; return true; }
        public bool SetValueString(string v) { if (IsReadOnly || StorageType == StorageType.String) return false; value = v; return true; }
    }

    public class ParameterSet : IEnumerable
    {
        readonly List<Parameter> items = new List<Parameter>();
        public bool Insert(Parameter parameter) { if (items.Contains(parameter)) return false; items.Add(parameter); return true; }
        public int Size => items.Count;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class XYZ
    {
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
    }

    public class View : Element
    {
        public ViewType ViewType { get; set; }
        public string Title => Name;
        public bool IsTemplate { get; set; }
        public bool CanBePrinted { get; set; } = true;
    }

    public class ViewSet : IEnumerable
    {
        readonly List<View> items = new List<View>();
        public bool Insert(View view) { if (items.Contains(view)) return false; items.Add(view); return true; }
        public bool Contains(View view) => items.Contains(view);
        public int Size => items.Count;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class Family : Element
    {
        public Category FamilyCategory { get; set; }
        public bool IsEditable { get; set; } = true;
        public ISet<ElementId> GetFamilySymbolIds() => new HashSet<ElementId>(Document.Elements.OfType<FamilySymbol>().Where(s => s.Family == this).Select(s => s.Id));
    }

    public class FamilySymbol : ElementType
    {
        public Family Family { get; set; }
    }

    public class ProjectInfo : Element
    {
    }

    public class Transaction : IDisposable
    {
        TransactionStatus status = TransactionStatus.Uninitialized;
        public Transaction(Document document, string name) { Document = document; Name = name; }
        public Document Document { get; }
        public string Name { get; }
        /// <summary>
        /// Start, Commit and RollBack only record the status here; Revit checks the transaction's
        /// state and throws, for example, when Commit is called on a transaction that was not
        /// started.
        /// </summary>
        public TransactionStatus Start() { status = TransactionStatus.Started; return status; }
        public TransactionStatus Commit() { status = TransactionStatus.Committed; return status; }
        public TransactionStatus RollBack() { status = TransactionStatus.RolledBack; return status; }
        public bool HasStarted() => status == TransactionStatus.Started;
        public bool HasEnded() => status == TransactionStatus.Committed || status == TransactionStatus.RolledBack;
        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }

    public class Document
    {
        public Document() { Add(ProjectInformation = new ProjectInfo { Name = "Project Information" }); }
        internal Guid UniqueKey { get; } = Guid.NewGuid();
        static int lastHandle;
        readonly int handle = System.Threading.Interlocked.Increment(ref lastHandle);
        /// <summary>The host's native document (a number here), which add-ins read to tell documents apart.</summary>
        internal unsafe void* getMFCDoc() => (void*)handle;
        /// <summary>Whether the document has changes not saved (set by the host).</summary>
        public bool IsModified { get; set; }
        public string PathName { get; set; } = "";
        public string Title { get; set; } = "";
        public bool IsFamilyDocument { get; set; }
        public bool IsWorkshared { get; set; }
        public bool IsReadOnlyFile { get; set; }
        public ProjectInfo ProjectInformation { get; }
        public Family OwnerFamily { get; set; }
        public Autodesk.Revit.ApplicationServices.Application Application { get; set; }
        public View ActiveView { get; set; }
        public bool IsValidObject { get; private set; } = true;
        /// <summary>The central model of a workshared document (set by the host).</summary>
        public string CentralPath { get; set; }
        public Settings Settings { get; } = new Settings();
        public BindingMap ParameterBindings => bindings ?? (bindings = new BindingMap(this));
        BindingMap bindings;
        /// <summary>The export setups the host knows (set by the host).</summary>
        public List<string> ExportSetups { get; } = new List<string> { "<In-Session Export Setup>" };

        readonly Dictionary<int, Element> elements = new Dictionary<int, Element>();
        int lastId;

        /// <summary>The host's part: an element the session creates (a link, a view, ...) joins the document.</summary>
        public void Add(Element element)
        {
            element.Id = new ElementId(++lastId);
            element.Document = this;
            elements[element.Id.IntegerValue] = element;
        }

        internal IEnumerable<Element> Elements => elements.Values;

        public Element GetElement(ElementId id) => id != null && elements.TryGetValue(id.IntegerValue, out var e) ? e : null;

        public ModelPath GetWorksharingCentralModelPath() => IsWorkshared ? ModelPathUtils.ConvertUserVisiblePathToModelPath(CentralPath ?? PathName) : null;

        /// <summary>Saves the document to a file (the file holds the document's title here).</summary>
        public void SaveAs(string filepath) => SaveAs(filepath, new SaveAsOptions());

        public void SaveAs(string filepath, SaveAsOptions options)
        {
            if (System.IO.File.Exists(filepath) && !options.OverwriteExistingFile)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The file already exists: " + filepath);
            var lines = new List<string> { Title };
            foreach (var link in Elements.OfType<LinkElementType>())
                if (link.ExternalFile != null && (link is RevitLinkType || link is CADLinkType))
                    lines.Add(link.ExternalFile.ExternalFileReferenceType + "\t" + ModelPathUtils.ConvertModelPathToUserVisiblePath(link.GetPath()) + "\t" + link.UniqueId);
            System.IO.File.WriteAllLines(filepath, lines);
            PathName = filepath;
            Title = System.IO.Path.GetFileNameWithoutExtension(filepath);
            if (options.GetWorksharingOptions()?.SaveAsCentral == true)
                CentralPath = filepath;
        }

        public void SaveAs(ModelPath path, SaveAsOptions options) => SaveAs(ModelPathUtils.ConvertModelPathToUserVisiblePath(path), options);

        /// <summary>The links a model file holds (its lines after the title), added to the document opened from it.</summary>
        internal void ReadLinks(string filepath)
        {
            foreach (string line in System.IO.File.ReadAllLines(filepath).Skip(1))
            {
                string[] parts = line.Split('\t');
                if (parts.Length < 2 || parts.Length > 3 || !Enum.TryParse(parts[0], out ExternalFileReferenceType type)) continue;
                LinkElementType link = type == ExternalFileReferenceType.RevitLink ? new RevitLinkType() : (LinkElementType)new CADLinkType();
                link.Name = System.IO.Path.GetFileName(parts[1]);
                link.ExternalFile = new ExternalFileReference(type, ModelPathUtils.ConvertUserVisiblePathToModelPath(parts[1]));
                Add(link);
                if (parts.Length == 3) link.uniqueId = parts[2];
            }
        }

        /// <summary>Saves the document to its file, with the session's saving and saved events.</summary>
        public void Save()
        {
            Application?.RaiseDocumentSaving(this);
            SaveAs(PathName, new SaveAsOptions { OverwriteExistingFile = true });
            IsModified = false;
            Application?.RaiseDocumentSaved(this);
        }

        public bool Close() => Close(true);

        /// <summary>
        /// The active document can be closed here; Revit throws when asked to close the document
        /// that is active.
        /// </summary>
        public bool Close(bool saveModified)
        {
            if (saveModified && IsModified) Save();
            Application?.RaiseDocumentClosing(this);
            IsValidObject = false;
            Application?.Documents.Remove(this);
            Application?.RaiseDocumentClosed(handle);
            return true;
        }

        /// <summary>Opens a family of the document as a family document.</summary>
        public Document EditFamily(Family family) => new Document { IsFamilyDocument = true, Title = family.Name, Application = Application };

        /// <summary>Exports views to DWG, DXF, DGN or SAT: one file a view, named after the destination (the
        /// drawing is not made here).</summary>
        public bool Export(string folder, string name, ICollection<ElementId> views, DWGExportOptions options) => Export(folder, name, views, ".dwg");
        public bool Export(string folder, string name, ICollection<ElementId> views, DXFExportOptions options) => Export(folder, name, views, ".dxf");
        public bool Export(string folder, string name, ICollection<ElementId> views, DGNExportOptions options) => Export(folder, name, views, ".dgn");
        public bool Export(string folder, string name, ICollection<ElementId> views, SATExportOptions options) => Export(folder, name, views, ".sat");

        bool Export(string folder, string name, ICollection<ElementId> views, string extension)
        {
            if (!System.IO.Directory.Exists(folder)) return false;
            foreach (var id in views)
                System.IO.File.WriteAllText(System.IO.Path.Combine(folder, name + (views.Count > 1 ? "-" + GetElement(id)?.Name : "") + extension), "");
            return true;
        }

        /// <summary>Links a CAD file into the view: a link type standing for the file and its placed instance.</summary>
        public bool Link(string file, DWGImportOptions options, View view, out ElementId elementId)
        {
            var type = new CADLinkType { Name = System.IO.Path.GetFileName(file),
                ExternalFile = new ExternalFileReference(ExternalFileReferenceType.CADLink, ModelPathUtils.ConvertUserVisiblePathToModelPath(file)) };
            Add(type);
            return Import(file, options, view, out elementId, type.Id);
        }

        /// <summary>Imports a CAD file into the view (its content is not read here).</summary>
        public bool Import(string file, DWGImportOptions options, View view, out ElementId elementId) => Import(file, options, view, out elementId, null);

        bool Import(string file, DWGImportOptions options, View view, out ElementId elementId, ElementId typeId)
        {
            elementId = ElementId.Invalid;
            if (!System.IO.File.Exists(file)) return false;
            IsModified = true;
            var instance = new ImportInstance { Name = System.IO.Path.GetFileName(file), Options = options, View = view, typeId = typeId };
            Add(instance);
            elementId = instance.Id;
            return true;
        }

        /// <summary>Exports the view as an image (an empty file here).</summary>
        public void ExportImage(ImageExportOptions options) => System.IO.File.WriteAllBytes(options.FilePath + ".png", new byte[0]);

        public void ReloadLatest(ReloadLatestOptions options)
        {
            // Apart from this check nothing happens here, while Revit loads the central model's
            // latest changes into the document.
            if (!IsWorkshared) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not workshared.");
        }
    }

    public class SaveAsOptions
    {
        public bool OverwriteExistingFile { get; set; }
        WorksharingSaveAsOptions worksharing;
        public void SetWorksharingOptions(WorksharingSaveAsOptions options) { worksharing = options; }
        public WorksharingSaveAsOptions GetWorksharingOptions() => worksharing;
    }

    public class WorksharingSaveAsOptions
    {
        public bool SaveAsCentral { get; set; }
    }

    public class ModelPath
    {
        internal ModelPath(string path) { UserVisiblePath = path; }
        internal string UserVisiblePath { get; }
        public bool Empty => string.IsNullOrEmpty(UserVisiblePath);
    }

    public static class ModelPathUtils
    {
        public static ModelPath ConvertUserVisiblePathToModelPath(string path) => new ModelPath(path);
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) => path?.UserVisiblePath ?? "";
        public static ModelPath ConvertCloudGUIDsToCloudPath(Guid projectGuid, Guid modelGuid) => new ModelPath("BIM 360://" + projectGuid + "/" + modelGuid);
    }

    public static class WorksharingUtils
    {
        /// <summary>Nobody else borrows elements here.</summary>
        public static CheckoutStatus GetCheckoutStatus(Document document, ElementId id) => CheckoutStatus.NotOwned;
    }

    public class FilteredElementCollector : IEnumerable<Element>
    {
        IEnumerable<Element> items;
        /// <summary>
        /// Iterating a collector with no filter applied gives every element of the document here;
        /// Revit throws instead.
        /// </summary>
        public FilteredElementCollector(Document document) { items = document.Elements.ToList(); }
        public FilteredElementIterator GetElementIterator() => new FilteredElementIterator(items);
        public FilteredElementCollector OfClass(Type type) { items = items.Where(type.IsInstanceOfType).ToList(); return this; }
        public FilteredElementCollector WherePasses(ElementFilter filter) { items = items.Where(filter.Passes).ToList(); return this; }
        public IEnumerator<Element> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public abstract class ElementFilter
    {
        internal abstract bool Passes(Element element);
    }

    public class ElementClassFilter : ElementFilter
    {
        readonly Type type;
        public ElementClassFilter(Type type) { this.type = type; }
        internal override bool Passes(Element element) => type.IsInstanceOfType(element);
    }
}
