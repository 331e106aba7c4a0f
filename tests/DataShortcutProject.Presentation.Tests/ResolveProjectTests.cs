/*
 * These tests build two project folders under a unique temporary root. Each folder holds a history
 * file with its project id and one surface shortcut that names a drawing file.
 * WorkingDirectory.Reload loads the folders into a ProjectsWorkset. The test then checks that
 * DataShortcutTools.ResolveProject picks the project whose shortcut matches both the surface and
 * the drawing file name, and that it records the match in the workset.
 */
using System;
using System.IO;
using CivilDataShortcut;
using CivilDataShortcut.Presentation;
using Xunit;

namespace DataShortcutProject.Presentation.Tests
{
    [Collection("WDManager.Dms")]
    public class ResolveProjectTests : IDisposable
    {
        /// <summary>
        /// This is a relative path, and only its file name ground.dwg matches the North project's
        /// shortcut.
        /// </summary>
        static readonly string Drawing = Path.Combine("work", "ground.dwg");
        /// <summary>
        /// Each test instance gets its own root folder. Dispose deletes it and ignores an
        /// IOException.
        /// </summary>
        readonly string _root = Path.Combine(Path.GetTempPath(), "dsp_" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            try { Directory.Delete(_root, true); } catch (IOException) { }
        }

        // A local project folder as Civil writes it, holding one surface shortcut.
        void WriteProject(string name, string guid, string surface, string file)
        {
            string shortcuts = Path.Combine(_root, name, "_Shortcuts");
            Directory.CreateDirectory(Path.Combine(shortcuts, "Surfaces"));
            // The uuid attribute joins the project name and the GUID with a hyphen.
            File.WriteAllText(Path.Combine(shortcuts, "ShortcutsHistory.xml"),
                "<History><ShortProjectID uuid=\"" + name + "-" + guid + "\" desc=\"\" /></History>");
            // The shortcut file name gets a random suffix after the surface name.
            File.WriteAllText(Path.Combine(shortcuts, "Surfaces", surface + "_" + Guid.NewGuid().ToString("N") + ".xml"),
                "<ProjectInfo><Shortcuts><Shortcut name=\"x\"><Criteria><File name=\"" + file + "\" /><Object name=\"" + surface +
                "\" type=\"AeccDbSurfaceTin\" useName=\"-1\" useHandle=\"-1\" handleLow=\"5\" handleHigh=\"0\" parentHandleLow=\"0\"" +
                " parentHandleHigh=\"0\" /></Criteria></Shortcut></Shortcuts></ProjectInfo>");
        }

        [Fact]
        public void ResolveProject_FindsTheProjectHoldingTheShortcut_AndRemembersIt()
        {
            // A fresh KnownMonikers has an empty Known set, so every DMS lookup returns an empty
            // moniker.
            WDManager.Dms = new KnownMonikers();
            WriteProject("North", "0f8fad5b-d9cb-469f-a165-70867728950e", "EG", "ground.dwg");
            WriteProject("South", "7c9e6679-7425-40de-944b-e07fc1f90ae7", "EG", "other.dwg");
            var wd = new WorkingDirectory(_root);
            wd.Reload();
            var set = new ProjectsWorkset(wd.Projects.Values);

            // Both projects hold a surface named EG, so the drawing's file name decides between
            // them. The match is cached under the surface name joined directly to the drawing
            // path, with no separator.
            var found = DataShortcutTools.ResolveProject(set, "EG", Drawing, false);
            Assert.Equal("North", found.Name);
            Assert.Same(found, set.PathNameToProjectMap["EG" + Drawing]);
            // No project holds a surface named FG, so the result is null.
            Assert.Null(DataShortcutTools.ResolveProject(set, "FG", Drawing, false));
        }
    }
}
