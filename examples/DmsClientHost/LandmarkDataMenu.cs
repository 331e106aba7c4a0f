// Does the DMS client's menu for the landmark data export and import (052): connects the dependency system to the
// data source as the client's ObbeRix plug-in does (its repository, PWRepository, and the DM database's client),
// then opens the wizard as the menu's commands do: Export with the selected folder and its design maps, Import
// into the selected folder (ImportExport.Export / Import, each a modal WizardForm).
using System.Collections;
using DmxImportExport;
using DranoTo;
using PWUtil;

public static class LandmarkDataMenu
{
    /// <summary>The dependency system over the data source, as the plug-in sets it up.</summary>
    public static KNSystem Connect()
    {
        var system = new KNSystem();
        system.Repository = new PWRepository(system);
        system.InitializeClient();
        return system;
    }

    /// <summary>The folder's design maps.</summary>
    public static KNDocument[] DesignMaps(KNSystem system, KNProject folder)
    {
        var maps = new ArrayList();
        foreach (KNDocument doc in folder.GetDocumentsForFolder(folder.ID, true, false))
            if (doc.IsDesignMap())
                maps.Add(doc);
        return (KNDocument[])maps.ToArray(typeof(KNDocument));
    }

    /// <summary>"Export Landmark Data" on a folder: the wizard with the folder and its design maps.</summary>
    public static void Export(KNSystem system, int folderId)
    {
        KNProject folder = system.Repository.GetProjectByID(folderId.ToString());
        ImportExport.Export(system, folder, DesignMaps(system, folder));
    }

    /// <summary>"Import Landmark Data" on a folder: the wizard that imports into it.</summary>
    public static void Import(KNSystem system, int folderId)
    {
        ImportExport.Import(system, system.Repository.GetProjectByID(folderId.ToString()));
    }
}
