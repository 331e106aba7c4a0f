// Stand-in for the CAD host's API (RevitAPI, Autodesk.Revit.DB): links and external files, sheets and schedules,
// export/import options, shared parameters and their bindings, file information. Only the members that built code
// calls; the host's file formats are not read or written (exports write empty files).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Links, images and shared parameters become elements or parameters of a stub document through
    /// its Add method or its project information, and whether a link loads depends only on whether
    /// its file exists on disk.
    /// </summary>
    public enum BuiltInCategory { INVALID = -1, OST_ProjectInformation = -2003101 }
    public enum BuiltInParameterGroup { INVALID = -1, PG_DATA = -5000100 }
    public enum ParameterType { Invalid, Text }
    public enum ExternalFileReferenceType { CADLink, DWFMarkup, Decal, KeynoteTable, RevitLink, AssemblyCodeTable, PointCloud }
    public enum LinkLoadResultType { LinkLoaded, LinkNotFound }
    public enum ImageFileType { BMP, JPEGLossless, JPEGMedium, JPEGSmallest, PNG, TARGA, TIFF }
    public enum ExportRange { VisibleRegionOfCurrentView, CurrentView, SetOfViews }
    public enum ACADVersion { Default, R2000, R2004, R2007, R2010, R2013, R2018 }
    public enum IFCImportAction { Open, Link }
    public enum IFCImportIntent { Parametric, Reference }
    public enum ImportPlacement { Origin, Centered, Shared, Site }
    public enum ImportColorMode { BlackAndWhite, Preserved, InvertColors }
    public enum ImportUnit { Default, Foot, Inch, Meter, Decimeter, Centimeter, Millimeter, Custom }

    public class Categories
    {
        readonly Dictionary<BuiltInCategory, Category> items = new Dictionary<BuiltInCategory, Category>();
        /// <summary>
        /// The category is made on first request with its name taken from the enum without the OST_
        /// prefix (ProjectInformation), not the host's display name.
        /// </summary>
        public Category get_Item(BuiltInCategory category)
        {
            if (!items.TryGetValue(category, out var c))
                items[category] = c = new Category { Name = category.ToString().Replace("OST_", ""), Id = new ElementId((int)category) };
            return c;
        }
    }

    public class Settings
    {
        public Categories Categories { get; } = new Categories();
    }

    public class InternalDefinition : Definition
    {
        public bool Visible { get; set; } = true;
    }

    public class ExternalDefinition : Definition
    {
        public bool UserModifiable { get; set; } = true;
    }

    public class ExternalDefinitionCreationOptions
    {
        public ExternalDefinitionCreationOptions(string name, ParameterType type) { Name = name; Type = type; }
        public string Name { get; }
        public ParameterType Type { get; }
        public bool UserModifiable { get; set; } = true;
    }

    public class Definitions : IEnumerable<Definition>
    {
        readonly List<Definition> items = new List<Definition>();
        /// <summary>
        /// Only the name and UserModifiable are kept; the parameter type given in the options is
        /// dropped here.
        /// </summary>
        public Definition Create(ExternalDefinitionCreationOptions options)
        {
            var definition = new ExternalDefinition { Name = options.Name, UserModifiable = options.UserModifiable };
            items.Add(definition);
            return definition;
        }
        public IEnumerator<Definition> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DefinitionGroup
    {
        internal DefinitionGroup(string name) { Name = name; }
        public string Name { get; }
        public Definitions Definitions { get; } = new Definitions();
    }

    public class DefinitionGroups
    {
        readonly List<DefinitionGroup> items = new List<DefinitionGroup>();
        public DefinitionGroup Create(string name)
        {
            if (items.Any(g => g.Name == name)) throw new Autodesk.Revit.Exceptions.ArgumentException("The group exists: " + name);
            var group = new DefinitionGroup(name);
            items.Add(group);
            return group;
        }
    }

    public class DefinitionFile
    {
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

    /// <summary>The document's shared-parameter bindings: a definition bound to the project information category
    /// becomes a parameter of the document's project information.</summary>
    public class BindingMap
    {
        readonly Document document;
        readonly HashSet<string> bound = new HashSet<string>();
        internal BindingMap(Document document) { this.document = document; }
        public bool Insert(Definition definition, ElementBinding binding, BuiltInParameterGroup group)
        {
            if (!bound.Add(definition.Name)) return false;
            foreach (Category category in binding.Categories)
                if (category.Id.IntegerValue == (int)BuiltInCategory.OST_ProjectInformation)
                    document.ProjectInformation.Parameters.Insert(new Parameter(definition));
            return true;
        }
    }

    public class BoundingBoxXYZ
    {
        public XYZ Min { get; set; }
        public XYZ Max { get; set; }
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
        public string SheetNumber { get; set; } = "";
    }

    public class ViewSheetSet : Element
    {
        public ViewSet Views { get; set; } = new ViewSet();
    }

    public class ViewScheduleExportOptions
    {
        public string FieldDelimiter { get; set; } = "\t";
    }

    public class ViewSchedule : View
    {
        /// <summary>Writes the schedule as delimited text (its rows are not kept here: the title line).</summary>
        public void Export(string folder, string name, ViewScheduleExportOptions options) =>
            System.IO.File.WriteAllText(System.IO.Path.Combine(folder, name), Name + Environment.NewLine);
    }

    public class ExternalFileReference
    {
        public ExternalFileReference(ExternalFileReferenceType type, ModelPath path) { ExternalFileReferenceType = type; this.path = path; }
        readonly ModelPath path;
        public ExternalFileReferenceType ExternalFileReferenceType { get; }
        public ModelPath GetAbsolutePath() => path;
        public PathType PathType { get; set; } = PathType.Absolute;
    }

    public enum PathType { Relative, Absolute, Server }

    public class View3D : View
    {
    }

    /// <summary>An element type that stands for an external file (a link, an image, a point cloud).</summary>
    public class LinkElementType : ElementType
    {
        /// <summary>The file (set by the host when it links it).</summary>
        public ExternalFileReference ExternalFile { get; set; }
        public ModelPath GetPath() => ExternalFile?.GetAbsolutePath();
        internal LinkLoadResult LoadExisting() =>
            new LinkLoadResult { LoadResult = System.IO.File.Exists(ModelPathUtils.ConvertModelPathToUserVisiblePath(GetPath())) ? LinkLoadResultType.LinkLoaded : LinkLoadResultType.LinkNotFound };
    }

    public class LinkLoadResult
    {
        public LinkLoadResultType LoadResult { get; set; }
        /// <summary>The link type that was made (RevitLinkType.Create).</summary>
        public ElementId ElementId { get; set; }
        public static bool IsCodeSuccess(LinkLoadResultType result) => result == LinkLoadResultType.LinkLoaded;
    }

    public class RevitLinkOptions
    {
        public RevitLinkOptions(bool isRelative) { IsRelative = isRelative; }
        public bool IsRelative { get; }
    }

    public class RevitLinkType : LinkElementType
    {
        /// <summary>Links the model file into the document: a link type standing for the file, loaded.</summary>
        public static LinkLoadResult Create(Document document, ModelPath path, RevitLinkOptions options)
        {
            var type = new RevitLinkType { Name = System.IO.Path.GetFileName(ModelPathUtils.ConvertModelPathToUserVisiblePath(path)),
                ExternalFile = new ExternalFileReference(ExternalFileReferenceType.RevitLink, path) { PathType = options.IsRelative ? PathType.Relative : PathType.Absolute } };
            document.Add(type);
            document.IsModified = true;
            LinkLoadResult result = type.Load();
            result.ElementId = type.Id;
            return result;
        }

        public LinkLoadResult Load() => LoadExisting();
        public LinkLoadResult Reload() => LoadExisting();

        /// <summary>Links the type to another model file, loaded from there.</summary>
        public LinkLoadResult LoadFrom(ModelPath path, WorksetConfiguration config)
        {
            ExternalFile = new ExternalFileReference(ExternalFileReferenceType.RevitLink, path);
            Name = System.IO.Path.GetFileName(ModelPathUtils.ConvertModelPathToUserVisiblePath(path));
            Document.IsModified = true;
            return LoadExisting();
        }

        /// <summary>Re-links the IFC file through its .rvt copy (the IFC content is not read here).</summary>
        public bool UpdateFromIFC(Document document, string ifcFilePath, string revitLinkedFilePath, bool recreateLink)
        {
            if (!System.IO.File.Exists(ifcFilePath)) return false;
            ExternalFile = new ExternalFileReference(ExternalFileReferenceType.RevitLink, ModelPathUtils.ConvertUserVisiblePathToModelPath(revitLinkedFilePath));
            return Load().LoadResult == LinkLoadResultType.LinkLoaded;
        }
    }

    public class CADLinkType : LinkElementType
    {
        public LinkLoadResult Reload() => LoadExisting();

        /// <summary>Links the type to another CAD file, loaded from there.</summary>
        public LinkLoadResult LoadFrom(string path)
        {
            ExternalFile = new ExternalFileReference(ExternalFileReferenceType.CADLink, ModelPathUtils.ConvertUserVisiblePathToModelPath(path));
            Name = System.IO.Path.GetFileName(path);
            Document.IsModified = true;
            return LoadExisting();
        }
    }

    /// <summary>Which worksets of a linked model open (all here).</summary>
    public class WorksetConfiguration
    {
    }

    /// <summary>A linked model placed in a document.</summary>
    public class RevitLinkInstance : Element
    {
        public ImportPlacement Placement { get; private set; }

        public static RevitLinkInstance Create(Document document, ElementId revitLinkTypeId, ImportPlacement placement)
        {
            var instance = new RevitLinkInstance { typeId = revitLinkTypeId, Placement = placement };
            document.Add(instance);
            return instance;
        }
    }

    /// <summary>How a CAD file is linked or imported.</summary>
    public class DWGImportOptions
    {
        public ImportPlacement Placement { get; set; }
        public ImportColorMode ColorMode { get; set; }
        public ImportUnit Unit { get; set; }
        public bool ThisViewOnly { get; set; }
        public bool OrientToView { get; set; }
        public bool AutoCorrectAlmostVHLines { get; set; }
    }

    /// <summary>A CAD file placed in a view of a document, linked (its type stands for the file) or imported, with
    /// the options it was placed with.</summary>
    public class ImportInstance : Element
    {
        public DWGImportOptions Options { get; internal set; }
        public View View { get; internal set; }
    }

    public class PointCloudType : LinkElementType
    {
    }

    public class ImageTypeOptions
    {
        public ImageTypeOptions(string path) { Path = path; }
        public string Path { get; }
    }

    public class ImagePlacementOptions
    {
    }

    public class ImageType : LinkElementType
    {
        public static ImageType Create(Document document, ImageTypeOptions options)
        {
            if (!System.IO.File.Exists(options.Path)) throw new Autodesk.Revit.Exceptions.ArgumentException("The image does not exist: " + options.Path);
            var type = new ImageType { Name = System.IO.Path.GetFileName(options.Path),
                ExternalFile = new ExternalFileReference(ExternalFileReferenceType.Decal, ModelPathUtils.ConvertUserVisiblePathToModelPath(options.Path)) };
            document.Add(type);
            return type;
        }

        public void Reload()
        {
            if (LoadExisting().LoadResult != LinkLoadResultType.LinkLoaded)
                throw new Autodesk.Revit.Exceptions.FileNotFoundException(ModelPathUtils.ConvertModelPathToUserVisiblePath(GetPath()));
        }
    }

    public class ImageInstance : Element
    {
        /// <summary>
        /// The view and the placement options are ignored here, while Revit places the image in
        /// that view.
        /// </summary>
        public static ImageInstance Create(Document document, View view, ElementId typeId, ImagePlacementOptions options)
        {
            var instance = new ImageInstance { typeId = typeId };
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
    }

    public class BaseExportOptions
    {
        public static IList<string> GetPredefinedSetupNames(Document document) => new List<string>(document.ExportSetups);
    }

    public class DWGExportOptions : BaseExportOptions
    {
        public ACADVersion FileVersion { get; set; }
        public bool MergedViews { get; set; }
        public static DWGExportOptions GetPredefinedOptions(Document document, string setupName) =>
            document.ExportSetups.Contains(setupName) ? new DWGExportOptions() : null;
    }

    public class DXFExportOptions : BaseExportOptions
    {
        public bool MergedViews { get; set; }
    }

    public class DGNExportOptions : BaseExportOptions
    {
        public bool MergedViews { get; set; }
    }

    public class SATExportOptions : BaseExportOptions
    {
    }

    public class ImageExportOptions
    {
        public string FilePath { get; set; }
        public ImageFileType HLRandWFViewsFileType { get; set; }
        public ExportRange ExportRange { get; set; }
        public int PixelSize { get; set; }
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

    /// <summary>The file information the host keeps in a project file (not read here: a plain, not workshared
    /// project).</summary>
    public class BasicFileInfo
    {
        public bool IsCentral { get; private set; }
        public bool IsLocal { get; private set; }
        public string CentralPath { get; private set; } = "";
        public static BasicFileInfo Extract(string file)
        {
            if (!System.IO.File.Exists(file)) throw new Autodesk.Revit.Exceptions.FileNotFoundException(file);
            return new BasicFileInfo();
        }
    }

    public static class TransmissionData
    {
        /// <summary>No document here was made by the host's eTransmit.</summary>
        public static bool IsDocumentTransmitted(ModelPath path) => false;
    }
}

namespace Autodesk.Revit.Exceptions
{
    public class FileAccessException : ApplicationException
    {
        public FileAccessException(string message) : base(message) { }
    }
    public class OperationCanceledException : ApplicationException
    {
        public OperationCanceledException(string message) : base(message) { }
    }
    public class FileNotFoundException : ApplicationException
    {
        public FileNotFoundException(string message) : base(message) { }
    }
    public class ForbiddenForDynamicUpdateException : InvalidOperationException
    {
        public ForbiddenForDynamicUpdateException(string message) : base(message) { }
    }
    public class CannotOpenBothCentralAndLocalException : InvalidOperationException
    {
        public CannotOpenBothCentralAndLocalException(string message) : base(message) { }
    }
}
