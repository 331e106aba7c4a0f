/*
 * Builds a project in memory with one working folder holding one DMS-mapped item. It then checks
 * that a browser set to show items, allow only mapped ones and make only items selectable shows
 * that folder under its single root, with the item as the folder's only child.
 */
using System.Linq;
using PwdiProject;
using PwdiProjectPresentation.Browsers;
using Xunit;

namespace PwdiProjectPresentation.Tests
{
    public class BrowserTests
    {
        [Fact]
        public void TheItemBrowserShowsAFolderWithItsMappedItem()
        {
            var project = new Project { Name = "Tower" };
            var work = new ProjectFolder { Name = "Work", FolderRole = FolderRole.WorkingFolder };
            var plan = new ProjectItem
            {
                Name = "Plan",
                Document = new RepositoryObjectRef { RepositoryId = @"::ODMA\DMS\D7!Cds", Repository = new Repository { RepositoryType = RepositoryType.PW } }
            };
            // The item is registered with the project and also added to the folder, and the
            // browser is expected to list it under that folder.
            project.Add(work);
            project.Add(plan);
            work.Add(plan);
            var browser = new BrowserVm { Project = project, ShowProjectItems = true, OnlyMappedAllowed = true, OnlyItemsSelectable = true };

            // Root holds one node, and that node's only child must be the Work folder.
            var folder = Assert.Single(browser.Root.Single().Children);
            Assert.Equal("Work", folder.Name);
            Assert.Equal("Plan", Assert.Single(folder.Children).Name);
        }
    }
}
