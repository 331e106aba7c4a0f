// The commands that CommandsRegistry registers and no copy holds, in the pattern of their registered siblings: the
// host command they take over (by ribbon id; their WM_COMMAND ids are in no file, so 0, which the registry skips)
// and, where no DMS step goes with them, the host's own command. The missing parameterless constructors of
// AttachReference and ExportCAD are here too.
#region Namespaces

using Autodesk.Revit.UI;

#endregion

namespace PWRevitIntegr
{
    public class NewFamily : CommandBase
    {
        public NewFamily()
            : base(0, "ID_FAMILY_NEW")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class NewConceptualMass : CommandBase
    {
        public NewConceptualMass()
            : base(0, "ID_NEW_CONCEPTUAL_MASS")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class NewTitleBlock : CommandBase
    {
        public NewTitleBlock()
            : base(0, "ID_NEW_TITLEBLOCK")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class NewAnnSymbol : CommandBase
    {
        public NewAnnSymbol()
            : base(0, "ID_NEW_ANNOTATION_SYMBOL")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    /// <summary>Save As of views from the ribbon (SaveAsViewMenuCmd is the application menu's).</summary>
    public class SaveAsViewCmd : SaveAsViewMenuCmd
    {
        public SaveAsViewCmd()
        {
            AddCommands(new int[0], new[] { "ID_SAVE_VIEWS_TO_LIBRARY" }, "ID_SAVE_VIEWS_TO_LIBRARY");
        }
    }

    /// <summary>Save to family from the application menu (SaveToFamilyCmd takes the WM command).</summary>
    public class SaveToFamilyMenuCmd : SaveToFamilyCmd
    {
        public SaveToFamilyMenuCmd()
            : base(0, "ID_SAVE_FAMILY_TO_LIBRARY")
        {
        }
    }

    /// <summary>Save group to library from the application menu (SaveToFamilyGRPCmd takes the WM command).</summary>
    public class SaveToFamilyGRPMenuCmd : SaveToFamilyGRPCmd
    {
        public SaveToFamilyGRPMenuCmd()
            : base(0, "ID_SAVE_GROUP_TO_LIBRARY")
        {
            //A group is saved, as by the WM command
            m_bSaveGroup = true;
        }
    }

    public class InsertViews : CommandBase
    {
        public InsertViews()
            : base(0, "ID_INSERT_VIEWS_FROM_FILE")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class InsertViews2D : CommandBase
    {
        public InsertViews2D()
            : base(0, "ID_INSERT_2D_ELEMENTS_FROM_FILE")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class ExportDXF : ExportCAD
    {
        public ExportDXF()
            : base(0, "ID_EXPORT_DXF")
        {
            m_etType = ExportType.DXF;
        }
    }

    public class ExportDGN : ExportCAD
    {
        public ExportDGN()
            : base(0, "ID_EXPORT_DGN")
        {
            m_etType = ExportType.DGN;
        }
    }

    public class ExportBuilding : ExportCAD
    {
        public ExportBuilding()
            : base(0, "ID_EXPORT_BUILDING_SITE")
        {
        }
    }

    public class ExportSAT : ExportCAD
    {
        public ExportSAT()
            : base(0, "ID_EXPORT_SAT")
        {
            m_etType = ExportType.SAT;
        }
    }

    public class ExportDWF : CommandBase
    {
        public ExportDWF()
            : base(0, "ID_EXPORT_DWF")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class ExportGBXML : CommandBase
    {
        public ExportGBXML()
            : base(0, "ID_EXPORT_GBXML")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class ExportOptionsIFC : CommandBase
    {
        public ExportOptionsIFC()
            : base(0, "ID_EXPORT_IFC_OPTIONS")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class ExportFamTypes : CommandBase
    {
        public ExportFamTypes()
            : base(0, "ID_EXPORT_FAMILY_TYPES")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class ImportFamTypes : CommandBase
    {
        public ImportFamTypes()
            : base(0, "ID_IMPORT_FAMILY_TYPES")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    /// <summary>Import CAD: the same dialog as the CAD link, importing instead of linking.</summary>
    public class ImportCAD : AttachCadReference
    {
        public ImportCAD()
            : base(0, "ID_FILE_IMPORT")
        {
            m_bIsLink = false;
        }
    }

    public class ImportGbXMLCmd : CommandBase
    {
        public ImportGbXMLCmd()
            : base(0, "ID_IMPORT_GBXML")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class ImportIFCOptionsCmd : CommandBase
    {
        public ImportIFCOptionsCmd()
            : base(0, "ID_IMPORT_IFC_OPTIONS")
        {
        }

        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public class MaterialLibCmd : MaterialsCmd
    {
        public MaterialLibCmd()
            : base(0, "ID_MATERIAL_LIBRARY")
        {
        }
    }

    /// <summary>Open of an exchange (.adsk) file, from the data source like the other opens.</summary>
    public class OpenADSKCmd : OpenRevitFileCmd
    {
        public OpenADSKCmd()
            : base(0, "ID_OPEN_ADSK")
        {
        }
    }

    /// <summary>Open of an IFC file, from the data source like the other opens.</summary>
    public class OpenIFCCmd : OpenRevitFileCmd
    {
        public OpenIFCCmd()
            : base(0, "ID_IFC_OPEN")
        {
        }
    }

    /// <summary>Save taken over: the host saves; the saved event brings the server copy up to date.</summary>
    public partial class SaveCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class AttachReference
    {
        public AttachReference()
            : this(0, "ID_RVTDOC_LINK")
        {
        }
    }

    public partial class ExportCAD
    {
        public ExportCAD()
            : this(0, "ID_EXPORT_DWG")
        {
        }
    }
}
