// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.DB): links and external files, views and sheets,
// export and import options, shared parameters, file information. Only the members that built code calls; the
// host's own file formats are not read (a plain stand-in: exports and imports write or read nothing).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum BuiltInCategory { INVALID = -1, OST_ProjectInformation = -2003101, OST_Views = -2000279, OST_Sheets = -2003100 }
    public enum BuiltInParameterGroup { INVALID = -1, PG_DATA = -5000100, PG_IDENTITY_DATA = -5000000 }
    public enum ParameterType { Invalid, Text, Integer, Number, Length, YesNo, URL }
    public enum ExternalFileReferenceType { CADLink, DWFMarkup, Decal, KeynoteTable, RevitLink, AssemblyCodeTable, PointCloud }
    public enum LinkLoadResultType { LinkLoaded, LinkNotFound, LinkNotLoaded, LinkOpenedInUseByAnother, LinkNotOpenedWorksetNotFound, LinkNotLoadedNothingToLoad }
    public enum ImageFileType { BMP, JPEGLossless, JPEGMedium, JPEGSmallest, PNG, TARGA, TIFF }
    public enum ExportRange { VisibleRegionOfCurrentView, CurrentView, SetOfViews }
    public enum ACADVersion { Default, R2000, R2004, R2007, R2010, R2013, R2018 }
    public enum IFCImportAction { Open, Link }
    public enum IFCImportIntent { Parametric, Reference }
    public enum PathType { Absolute, Relative, Server }

    public class Categories : IEnumerable
    {
        readonly Dictionary<BuiltInCategory, Category> items = new Dictionary<BuiltInCategory, Category>();
        public Category get_Item(BuiltInCategory category)
        {
            if (!items.TryGetValue(category, out var c))
                items[category] = c = new Category { Name = category.ToString().Replace("OST_", ""), Id = new ElementId((int)category) };
            return c;
        }
        public IEnumerator GetEnumerator() => items.Values.GetEnumerator();
    }

    public class Settings
    {
        public Categories Categories { get; } = new Categories();
    }

    public class InternalDefinition : Definition
    {
        public bool Visible { get; set; } = true;
        public BuiltInParameterGroup ParameterGroup { get; set; }
    }

    public class ExternalDefinition : Definition
    {
        public Guid GUID { get; set; } = Guid.NewGuid();
        public bool UserModifiable { get; set; } = true;
    }

    public class ExternalDefinitionCreationOptions
    {
        public ExternalDefinitionCreationOptions(string name, ParameterType type) { Name = name; Type = type; }
        public string Name { get; set; }
        public ParameterType Type { get; set; }
        public bool UserModifiable { get; set; } = true;
        public bool Visible { get; set; } = true;
        public Guid GUID { get; set; } = Guid.NewGuid();
    }

    public class Definitions : IEnumerable<Definition>
    {
        readonly List<Definition> items = new List<Definition>();
        public Definition Create(ExternalDefinitionCreationOptions options)
        {
            var definition = new ExternalDefinition { Name = options.Name, GUID = options.GUID, UserModifiable = options.UserModifiable };
            items.Add(definition);
            return definition;
        }
        public Definition get_Item(string name) => items.FirstOrDefault(d => d.Name == name);
        public IEnumerator<Definition> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DefinitionGroup
    {
        internal DefinitionGroup(string name) { Name = name; }
        public string Name { get; }
        public Definitions Definitions { get; } = new Definitions();
    }

    public class DefinitionGroups : IEnumerable<DefinitionGroup>
    {
        readonly List<DefinitionGroup> items = new List<DefinitionGroup>();
        public DefinitionGroup Create(string name)
        {
            if (items.Any(g => g.Name == name)) throw new Autodesk.Revit.Exceptions.ArgumentException("The group exists: " + name);
            var group = new DefinitionGroup(name);
            items.Add(group);
            return group;
        }
        public DefinitionGroup get_Item(string name) => items.FirstOrDefault(g => g.Name == name);
        public IEnumerator<DefinitionGroup> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DefinitionFile
    {
        public string Filename { get; set; }
        public DefinitionGroups Groups { get; } = new DefinitionGroups();
    }

    public class ElementBinding
    {
        public ElementBinding(CategorySet categories) { Categories = categories; }
        public CategorySet Categories { get; }
    }

    public class InstanceBinding : ElementBinding
    {
        public InstanceBinding(CategorySet categories) : base(categories) { }
    }

    /// <summary>The document's shared-parameter bindings: each bound definition becomes a parameter of the
    /// elements of its categories (here: the project information).</summary>
    public class BindingMap
    {
        readonly Document document;
        readonly Dictionary<string, ElementBinding> items = new Dictionary<string, ElementBinding>();
        internal BindingMap(Document document) { this.document = document; }
        public bool Insert(Definition definition, ElementBinding binding, BuiltInParameterGroup group)
        {
            if (items.ContainsKey(definition.Name)) return false;
            items[definition.Name] = binding;
            foreach (Category category in binding.Categories)
                if (category.Id.IntegerValue == (int)BuiltInCategory.OST_ProjectInformation)
                    document.ProjectInformation.Parameters.Insert(new Parameter(definition.Name));
            return true;
        }
        public bool Contains(Definition definition) => items.ContainsKey(definition.Name);
        public int Size => items.Count;
    }

    public class BoundingBoxXYZ
    {
        public XYZ Min { get; set; } = XYZ.Zero;
        public XYZ Max { get; set; } = XYZ.Zero;
    }

    public class FilteredElementIterator : IEnumerator<Element>
    {
        readonly IEnumerator<Element> inner;
        internal FilteredElementIterator(IEnumerable<Element> items) { inner = items.GetEnumerator(); }
        public Element Current => inner.Current;
        object IEnumerator.Current => Current;
        public bool MoveNext() => inner.MoveNext();
        public void Reset() => inner.Reset();
        public void Dispose() => inner.Dispose();
    }

    public class ViewSheet : View
    {
        public ViewSheet() { ViewType = ViewType.DrawingSheet; }
        public string SheetNumber { get; set; } = "";
    }

    public class ViewSheetSet : Element
    {
        public ViewSet Views { get; set; } = new ViewSet();
    }

    public class ViewScheduleExportOptions
    {
        public string FieldDelimiter { get; set; } = "\t";
        public string TextQualifier { get; set; } = "\"";
        public bool Title { get; set; } = true;
        public bool HeadersFootersBlanks { get; set; } = true;
    }

    public class ViewSchedule : View
    {
        public ViewSchedule() { ViewType = ViewType.Schedule; }
        /// <summary>Writes the schedule's rows (none are kept here: its title line) as delimited text.</summary>
        public void Export(string folder, string name, ViewScheduleExportOptions options) =>
            System.IO.File.WriteAllText(System.IO.Path.Combine(folder, name), (options?.Title ?? true) ? Name + Environment.NewLine : "");
    }

    public class ExternalFileReference
    {
        public ExternalFileReference(ExternalFileReferenceType type, ModelPath path) { ExternalFileReferenceType = type; path_ = path; }
        readonly ModelPath path_;
        public ExternalFileReferenceType ExternalFileReferenceType { get; }
        public ModelPath GetPath() => path_;
        public ModelPath GetAbsolutePath() => path_;
    }

    /// <summary>An element that stands for an external file (a link, an image, a point cloud).</summary>
    public class LinkElementType : ElementType
    {
        public ExternalFileReference ExternalFile { get; set; }
        public ModelPath GetPath() => ExternalFile?.GetPath();
    }

    public class LinkLoadResult
    {
        public LinkLoadResultType LoadResult { get; set; }
        public static bool IsCodeSuccess(LinkLoadResultType result) => result == LinkLoadResultType.LinkLoaded;
    }

    public class RevitLinkType : LinkElementType
    {
        public bool Loaded { get; private set; }
        public LinkLoadResult Load()
        {
            var path = ModelPathUtils.ConvertModelPathToUserVisiblePath(GetPath());
            Loaded = System.IO.File.Exists(path);
            return new LinkLoadResult { LoadResult = Loaded ? LinkLoadResultType.LinkLoaded : LinkLoadResultType.LinkNotFound };
        }
        public LinkLoadResult Reload() => Load();
        public LinkLoadResult LoadFrom(ModelPath path, WorksetConfiguration config)
        {
            ExternalFile = new ExternalFileReference(ExternalFileReferenceType.RevitLink, path);
            return Load();
        }
        public void Unload(object saveCoordinates) { Loaded = false; }
        /// <summary>Re-links the IFC file through its .rvt copy (the IFC content is not read here: the copy must exist).</summary>
        public bool UpdateFromIFC(Document document, string ifcFilePath, string revitLinkedFilePath, bool recreateLink)
        {
            if (!System.IO.File.Exists(ifcFilePath)) return false;
            ExternalFile = new ExternalFileReference(ExternalFileReferenceType.RevitLink, ModelPathUtils.ConvertUserVisiblePathToModelPath(revitLinkedFilePath));
            return Load().LoadResult == LinkLoadResultType.LinkLoaded;
        }
    }

    public class CADLinkType : LinkElementType
    {
        public LinkLoadResult Reload()
        {
            var path = ModelPathUtils.ConvertModelPathToUserVisiblePath(GetPath());
            return new LinkLoadResult { LoadResult = System.IO.File.Exists(path) ? LinkLoadResultType.LinkLoaded : LinkLoadResultType.LinkNotFound };
        }
        public LinkLoadResult LoadFrom(string path)
        {
            ExternalFile = new ExternalFileReference(ExternalFileReferenceType.CADLink, ModelPathUtils.ConvertUserVisiblePathToModelPath(path));
            return Reload();
        }
    }

    public class PointCloudType : LinkElementType
    {
    }

    public class ImageTypeOptions
    {
        public ImageTypeOptions(string path) { Path = path; }
        public string Path { get; set; }
    }

    public class ImagePlacementOptions
    {
        public XYZ Location { get; set; } = XYZ.Zero;
    }

    public class ImageType : LinkElementType
    {
        public string Path => ModelPathUtils.ConvertModelPathToUserVisiblePath(GetPath());
        public static ImageType Create(Document document, ImageTypeOptions options)
        {
            if (!System.IO.File.Exists(options.Path)) throw new Autodesk.Revit.Exceptions.ArgumentException("The image does not exist: " + options.Path);
            var type = new ImageType { Name = System.IO.Path.GetFileName(options.Path),
                ExternalFile = new ExternalFileReference(ExternalFileReferenceType.Decal, ModelPathUtils.ConvertUserVisiblePathToModelPath(options.Path)) };
            document.Add(type);
            return type;
        }
        public void Reload() { if (!System.IO.File.Exists(Path)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(Path); }
        public void ReloadFrom(string path) { ExternalFile = new ExternalFileReference(ExternalFileReferenceType.Decal, ModelPathUtils.ConvertUserVisiblePathToModelPath(path)); Reload(); }
    }

    public class ImageInstance : Element
    {
        public ElementId TypeIdOfImage { get; private set; }
        public static ImageInstance Create(Document document, View view, ElementId typeId, ImagePlacementOptions options)
        {
            var instance = new ImageInstance { TypeIdOfImage = typeId, TypeId = typeId };
            document.Add(instance);
            return instance;
        }
    }

    public static class ExternalFileUtils
    {
        public static ICollection<ElementId> GetAllExternalFileReferences(Document document) =>
            document.Elements.OfType<LinkElementType>().Where(e => e.ExternalFile != null).Select(e => e.Id).ToList();
        public static ExternalFileReference GetExternalFileReference(Document document, ElementId id) =>
            (document.GetElement(id) as LinkElementType)?.ExternalFile;
        public static bool IsExternalFileReference(Document document, ElementId id) => GetExternalFileReference(document, id) != null;
    }

    public class BaseExportOptions
    {
        public static IList<string> GetPredefinedSetupNames(Document document) => new List<string>(document.ExportSetups);
    }

    public class DWGExportOptions : BaseExportOptions
    {
        public ACADVersion FileVersion { get; set; } = ACADVersion.Default;
        public bool MergedViews { get; set; }
        public static DWGExportOptions GetPredefinedOptions(Document document, string setupName) =>
            document.ExportSetups.Contains(setupName) ? new DWGExportOptions() : null;
    }

    public class ImageExportOptions
    {
        public string FilePath { get; set; }
        public ImageFileType HLRandWFViewsFileType { get; set; } = ImageFileType.PNG;
        public ImageFileType ShadowViewsFileType { get; set; } = ImageFileType.PNG;
        public ExportRange ExportRange { get; set; }
        public int PixelSize { get; set; } = 512;
        public double ZoomType { get; set; }
    }

    public class IFCImportOptions
    {
        public IFCImportAction Action { get; set; }
        public IFCImportIntent Intent { get; set; }
        public bool CreateLinkInstanceOnly { get; set; }
        public bool ForceImport { get; set; }
        public string RevitLinkFileName { get; set; }
    }

    public class ReloadLatestOptions
    {
    }

    /// <summary>The file information the host keeps in a project file (not read here: a file written by this
    /// stand-in is a plain, not workshared project).</summary>
    public class BasicFileInfo
    {
        public bool IsWorkshared { get; private set; }
        public bool IsCentral { get; private set; }
        public bool IsLocal { get; private set; }
        public string CentralPath { get; private set; } = "";
        public string Username { get; private set; } = "";
        public string SavedInVersion { get; private set; } = "";
        public static BasicFileInfo Extract(string file)
        {
            if (!System.IO.File.Exists(file)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(file);
            return new BasicFileInfo();
        }
    }

    public static class TransmissionData
    {
        public static bool IsDocumentTransmitted(ModelPath path) => false;
    }
}

namespace Autodesk.Revit.Exceptions
{
    public class FileAccessException : ApplicationException
    {
        public FileAccessException() { }
        public FileAccessException(string message) : base(message) { }
    }
    public class FileNotFoundException : ApplicationException
    {
        public FileNotFoundException() { }
        public FileNotFoundException(string message) : base(message) { }
    }
    public class ForbiddenForDynamicUpdateException : InvalidOperationException
    {
        public ForbiddenForDynamicUpdateException() { }
        public ForbiddenForDynamicUpdateException(string message) : base(message) { }
    }
    public class CannotOpenBothCentralAndLocalException : InvalidOperationException
    {
        public CannotOpenBothCentralAndLocalException() { }
        public CannotOpenBothCentralAndLocalException(string message) : base(message) { }
    }
}
