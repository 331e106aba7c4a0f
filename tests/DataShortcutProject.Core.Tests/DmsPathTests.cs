/*
 * Checks two static helpers. WDManager's path tests accept working-copy paths with a dms or
 * d-numbered folder, and the versioned test also needs a ver folder beneath it. NameFromID strips
 * the trailing GUID from a project id and throws ArgumentException for an id such as short-id,
 * which has none.
 */
using CivilDataShortcut;
using Xunit;

namespace DataShortcutProject.Core.Tests
{
    public class DmsPathTests
    {
        [Fact]
        public void DmsWorkingCopyPaths_AreToldFromLocalOnes()
        {
            Assert.True(WDManager.LooksLikeDmsPath(@"C:\pw\work\dms01234\road.dwg"));
            Assert.True(WDManager.LooksLikeDmsPath(@"C:\pw\work\d0001234\ver00002\road.dwg"));
            Assert.False(WDManager.LooksLikeDmsPath(@"C:\projects\road\road.dwg"));
            Assert.True(WDManager.LooksLikeDmsVersionedPath(@"C:\pw\work\d0001234\ver00002\road.dwg"));
            Assert.False(WDManager.LooksLikeDmsVersionedPath(@"C:\pw\work\dms01234\road.dwg"));
        }

        [Fact]
        public void ProjectName_IsTheIdWithoutItsGuid()
        {
            Assert.Equal("My-Road", CivilDataShortcut.DataShortcutProject.NameFromID("My-Road-0f8fad5b-d9cb-469f-a165-70867728950e"));
            Assert.Throws<System.ArgumentException>(() => CivilDataShortcut.DataShortcutProject.NameFromID("short-id"));
        }
    }
}
