// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.DB): a document holds its elements in memory; only the
// members that built code calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum DocumentType { Project, Family, Template, BuildingComponent, IFCProject, Other }
    public enum ViewType { Undefined, FloorPlan, CeilingPlan, Elevation, ThreeD, Schedule, DrawingSheet, ProjectBrowser, Report, DraftingView, Legend, SystemBrowser, EngineeringPlan, AreaPlan, Section, Detail, CostReport, LoadsReport, PresureLossReport, ColumnSchedule, PanelSchedule, Walkthrough, Rendering, Internal }
    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed, Pending, Error, Proceed }
    public enum CheckoutStatus { OwnedByCurrentUser, OwnedByOtherUser, NotOwned }

    public class ElementId : IEquatable<ElementId>, IComparable<ElementId>
    {
        public ElementId(int id) { IntegerValue = id; }
        public int IntegerValue { get; }
        public static ElementId InvalidElementId { get; } = new ElementId(-1);
        public bool Equals(ElementId other) => other != null && other.IntegerValue == IntegerValue;
        public override bool Equals(object obj) => Equals(obj as ElementId);
        public override int GetHashCode() => IntegerValue;
        public int CompareTo(ElementId other) => IntegerValue.CompareTo(other?.IntegerValue ?? int.MinValue);
        public override string ToString() => IntegerValue.ToString();
        public static bool operator ==(ElementId a, ElementId b) => ReferenceEquals(a, b) || (a is object && a.Equals(b));
        public static bool operator !=(ElementId a, ElementId b) => !(a == b);
    }

    public class Element : IDisposable
    {
        public Element() { }
        public Element(Document document) { Document = document; document?.Add(this); }
        public Document Document { get; internal set; }
        public ElementId Id { get; internal set; } = ElementId.InvalidElementId;
        public virtual string Name { get; set; }
        public Category Category { get; set; }
        public ParameterSet Parameters { get; } = new ParameterSet();
        public ElementId GetTypeId() => TypeId ?? ElementId.InvalidElementId;
        public ElementId TypeId { get; set; }
        public bool IsValidObject => Document == null || Document.GetElement(Id) == this;
        public BoundingBoxXYZ get_BoundingBox(View view) => BoundingBox;
        public BoundingBoxXYZ BoundingBox { get; set; }
        public Parameter LookupParameter(string name) => Parameters.Cast<Parameter>().FirstOrDefault(p => p.Definition.Name == name);
        public void Dispose() { }
    }

    public class ElementType : Element
    {
        public ElementType() { }
        public ElementType(Document document) : base(document) { }
        public string FamilyName { get; set; }
    }

    public class Category
    {
        public string Name { get; set; }
        public ElementId Id { get; set; } = ElementId.InvalidElementId;
    }

    public class CategorySet : IEnumerable
    {
        readonly List<Category> items = new List<Category>();
        public bool Insert(Category category) { if (items.Contains(category)) return false; items.Add(category); return true; }
        public bool Contains(Category category) => items.Contains(category);
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ElementSet : IEnumerable
    {
        readonly List<Element> items = new List<Element>();
        public void Insert(Element element) { if (!items.Contains(element)) items.Add(element); }
        public bool Contains(Element element) => items.Contains(element);
        public void Clear() => items.Clear();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class Definition
    {
        public string Name { get; set; }
    }

    public enum StorageType { None, Integer, Double, String, ElementId }

    public class Parameter
    {
        public Parameter(string name, StorageType storageType = StorageType.String) { Definition = new Definition { Name = name }; StorageType = storageType; }
        public Definition Definition { get; }
        public StorageType StorageType { get; }
        public bool IsReadOnly { get; set; }
        public bool HasValue => value != null;
        object value;
        public string AsString() => value as string;
        public string AsValueString() => value?.ToString();
        public int AsInteger() => value is int i ? i : 0;
        public double AsDouble() => value is double d ? d : 0;
        public ElementId AsElementId() => value as ElementId ?? ElementId.InvalidElementId;
        public bool Set(string v) { if (IsReadOnly) return false; value = v; return true; }
        public bool Set(int v) { if (IsReadOnly) return false; value = v; return true; }
        public bool Set(double v) { if (IsReadOnly) return false; value = v; return true; }
        public bool Set(ElementId v) { if (IsReadOnly) return false; value = v; return true; }
    }

    public class ParameterSet : IEnumerable
    {
        readonly List<Parameter> items = new List<Parameter>();
        public bool Insert(Parameter parameter) { if (items.Contains(parameter)) return false; items.Add(parameter); return true; }
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class XYZ
    {
        public XYZ() { }
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public static XYZ Zero { get; } = new XYZ();
    }

    public class View : Element
    {
        public View() { }
        public View(Document document) : base(document) { }
        public ViewType ViewType { get; set; }
        public bool IsTemplate { get; set; }
        public string Title => Name;
        public bool CanBePrinted { get; set; } = true;
    }

    public class ViewSet : IEnumerable
    {
        readonly List<View> items = new List<View>();
        public bool Insert(View view) { if (items.Contains(view)) return false; items.Add(view); return true; }
        public bool Contains(View view) => items.Contains(view);
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class Family : Element
    {
        public Family() { }
        public Family(Document document) : base(document) { }
        public Category FamilyCategory { get; set; }
        public bool IsEditable { get; set; } = true;
        public bool IsInPlace { get; set; }
        public ISet<ElementId> GetFamilySymbolIds() => new HashSet<ElementId>(Document.Elements.OfType<FamilySymbol>().Where(s => s.Family == this).Select(s => s.Id));
    }

    public class FamilySymbol : ElementType
    {
        public Family Family { get; set; }
    }

    public class ProjectInfo : Element
    {
        public ProjectInfo() { }
        public ProjectInfo(Document document) : base(document) { }
        public string Number { get; set; }
        public string ClientName { get; set; }
        public string Address { get; set; }
        public string Status { get; set; }
    }

    public class Transaction : IDisposable
    {
        public Transaction(Document document) { Document = document; }
        public Transaction(Document document, string name) { Document = document; Name = name; }
        public Document Document { get; }
        public string Name { get; set; }
        TransactionStatus status = TransactionStatus.Uninitialized;
        public TransactionStatus Start() { status = TransactionStatus.Started; return status; }
        public TransactionStatus Start(string name) { Name = name; return Start(); }
        public TransactionStatus Commit() { status = TransactionStatus.Committed; return status; }
        public TransactionStatus RollBack() { status = TransactionStatus.RolledBack; return status; }
        public TransactionStatus GetStatus() => status;
        public bool HasStarted() => status == TransactionStatus.Started;
        public bool HasEnded() => status == TransactionStatus.Committed || status == TransactionStatus.RolledBack;
        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }

    public class Document : IDisposable
    {
        public Document() { ProjectInformation = new ProjectInfo(this) { Name = "Project Information" }; }
        public string PathName { get; set; } = "";
        public string Title { get; set; } = "";
        public bool IsFamilyDocument { get; set; }
        public bool IsWorkshared { get; set; }
        public bool IsReadOnlyFile { get; set; }
        public bool IsModified { get; set; }
        public bool IsLinked { get; set; }
        public ProjectInfo ProjectInformation { get; }
        public Family OwnerFamily { get; set; }
        public Autodesk.Revit.ApplicationServices.Application Application { get; set; }
        public View ActiveView { get; set; }
        public bool IsValidObject { get; private set; } = true;
        public Settings Settings { get; } = new Settings();
        public BindingMap ParameterBindings => bindings ?? (bindings = new BindingMap(this));
        BindingMap bindings;
        /// <summary>The export setups the host knows (set by the host's stand-in).</summary>
        public List<string> ExportSetups { get; } = new List<string> { "<In-Session Export Setup>" };

        /// <summary>Exports views to DWG: one file a view, named after the destination (the drawing content is not
        /// made here).</summary>
        public bool Export(string folder, string name, ICollection<ElementId> views, DWGExportOptions options)
        {
            if (!System.IO.Directory.Exists(folder)) return false;
            foreach (var id in views)
                System.IO.File.WriteAllText(System.IO.Path.Combine(folder, name + (views.Count > 1 ? "-" + GetElement(id)?.Name : "") + ".dwg"), "");
            return true;
        }

        public void ExportImage(ImageExportOptions options)
        {
            System.IO.File.WriteAllBytes(options.FilePath + ".png", new byte[0]);
        }

        public void ReloadLatest(ReloadLatestOptions options)
        {
            if (!IsWorkshared) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is not workshared.");
        }

        readonly Dictionary<int, Element> elements = new Dictionary<int, Element>();
        int lastId;

        internal void Add(Element element)
        {
            element.Id = new ElementId(++lastId);
            element.Document = this;
            elements[element.Id.IntegerValue] = element;
        }

        public Element GetElement(ElementId id) => id != null && elements.TryGetValue(id.IntegerValue, out var e) ? e : null;
        public Element GetElement(string uniqueId) => null;
        internal IEnumerable<Element> Elements => elements.Values;
        public ICollection<ElementId> Delete(ElementId id) { elements.Remove(id.IntegerValue); return new List<ElementId> { id }; }

        public ModelPath GetWorksharingCentralModelPath() => IsWorkshared ? ModelPathUtils.ConvertUserVisiblePathToModelPath(CentralPath ?? PathName) : null;
        public string CentralPath { get; set; }

        public void SaveAs(string filepath) { SaveAs(filepath, new SaveAsOptions()); }
        public void SaveAs(string filepath, SaveAsOptions options)
        {
            if (System.IO.File.Exists(filepath) && !(options?.OverwriteExistingFile ?? false))
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The file already exists.");
            System.IO.File.WriteAllText(filepath, Title);
            PathName = filepath;
            Title = System.IO.Path.GetFileNameWithoutExtension(filepath);
            IsModified = false;
        }
        public void SaveAs(ModelPath path, SaveAsOptions options) => SaveAs(ModelPathUtils.ConvertModelPathToUserVisiblePath(path), options);
        public void Save() { IsModified = false; }
        public void Save(SaveOptions options) { IsModified = false; }
        public bool Close() => Close(true);
        public bool Close(bool saveModified) { IsValidObject = false; Application?.Documents.Remove(this); return true; }
        public Document EditFamily(Family family) => new Document { IsFamilyDocument = true, Title = family.Name, Application = Application };
        public void Dispose() { }
    }

    public class SaveOptions
    {
        public bool Compact { get; set; }
    }

    public class SaveAsOptions
    {
        public bool OverwriteExistingFile { get; set; }
        public bool Compact { get; set; }
        public int MaximumBackups { get; set; }
        public ElementId PreviewViewId { get; set; }
        WorksharingSaveAsOptions worksharing;
        public void SetWorksharingOptions(WorksharingSaveAsOptions options) { worksharing = options; }
        public WorksharingSaveAsOptions GetWorksharingOptions() => worksharing;
    }

    public class WorksharingSaveAsOptions
    {
        public bool SaveAsCentral { get; set; }
        public SimpleWorksetConfiguration OpenWorksetsDefault { get; set; }
        public bool ClearTransmitted { get; set; }
    }

    public enum SimpleWorksetConfiguration { AllWorksets, LastViewed, AskUserToSpecify, AllEditable }

    public class ModelPath
    {
        internal ModelPath(string path) { UserVisiblePath = path; }
        internal string UserVisiblePath { get; }
        public bool Empty => string.IsNullOrEmpty(UserVisiblePath);
        public bool ServerPath { get; internal set; }
        public bool CloudPath { get; internal set; }
        public Guid GetModelGUID() => modelGuid;
        public Guid GetProjectGUID() => projectGuid;
        internal Guid modelGuid, projectGuid;
    }

    public class FilePath : ModelPath
    {
        public FilePath(string path) : base(path) { }
    }

    public static class ModelPathUtils
    {
        public const string ServerPrefix = "RSN://";
        public static ModelPath ConvertUserVisiblePathToModelPath(string path) =>
            new ModelPath(path) { ServerPath = path != null && path.StartsWith(ServerPrefix, StringComparison.OrdinalIgnoreCase) };
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) => path?.UserVisiblePath ?? "";
        public static bool IsValidUserVisibleFullServerPath(string path) => path != null && path.StartsWith(ServerPrefix, StringComparison.OrdinalIgnoreCase) && path.Length > ServerPrefix.Length;
        public static ModelPath ConvertCloudGUIDsToCloudPath(Guid projectGuid, Guid modelGuid) =>
            new ModelPath("BIM 360://" + projectGuid + "/" + modelGuid) { CloudPath = true, modelGuid = modelGuid, projectGuid = projectGuid };
    }

    public static class WorksharingUtils
    {
        public static CheckoutStatus GetCheckoutStatus(Document document, ElementId id) => CheckoutStatus.NotOwned;
        public static CheckoutStatus GetCheckoutStatus(Document document, ElementId id, out string owner) { owner = ""; return CheckoutStatus.NotOwned; }
    }

    public class FilteredElementCollector : IEnumerable<Element>
    {
        IEnumerable<Element> items;
        public FilteredElementCollector(Document document) { items = document.Elements.ToList(); }
        public FilteredElementCollector(Document document, ElementId viewId) : this(document) { }
        public FilteredElementIterator GetElementIterator() => new FilteredElementIterator(items);
        public FilteredElementCollector OfClass(Type type) { items = items.Where(type.IsInstanceOfType).ToList(); return this; }
        public FilteredElementCollector WherePasses(ElementFilter filter) { items = items.Where(filter.Passes).ToList(); return this; }
        public FilteredElementCollector WhereElementIsNotElementType() { items = items.Where(e => !(e is ElementType)).ToList(); return this; }
        public FilteredElementCollector WhereElementIsElementType() { items = items.Where(e => e is ElementType).ToList(); return this; }
        public IList<Element> ToElements() => items.ToList();
        public ICollection<ElementId> ToElementIds() => items.Select(e => e.Id).ToList();
        public Element FirstElement() => items.FirstOrDefault();
        public int GetElementCount() => items.Count();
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
