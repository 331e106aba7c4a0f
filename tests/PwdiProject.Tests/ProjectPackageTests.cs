/*
 * Saves projects to a package file or stream, loads them back, and checks that settings, the
 * folder tree, items, mappings and persons survive with their links rebuilt to the loaded objects.
 * MakeProject builds a Work folder with a Models subfolder, one mapping shared by a folder and an
 * item, one item in each folder, and a person with two roles. The package is a System.IO.Packaging
 * package, so one test edits its Item/Item.xml part directly to remove the classification
 * attributes of the items. The last test checks how top-level folders are reordered.
 */
using System;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.Xml;
using PwdiProject;
using Xunit;

namespace PwdiProject.Tests
{
    public class ProjectPackageTests : IDisposable
    {
        /// <summary>
        /// Each test instance gets its own directory, which Dispose removes with everything in it.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "pwdiproj-" + Guid.NewGuid().ToString("N"));

        public ProjectPackageTests() { Directory.CreateDirectory(_dir); }
        public void Dispose() { Directory.Delete(_dir, true); }

        /// <summary>
        /// Builds a reference into the PW repository "dms". The file name comes from the path, and
        /// the id is what the Odmaid lookups search for.
        /// </summary>
        static RepositoryObjectRef DmsRef(string path, string odmaid) => new RepositoryObjectRef
        {
            Name = Path.GetFileName(path), RepositoryPath = path, RepositoryId = odmaid,
            Repository = new Repository { RepositoryId = "dms", RepositoryType = RepositoryType.PW }
        };

        /// <summary>
        /// The path may be null when the project is saved only to a stream.
        /// </summary>
        static Project MakeProject(string path)
        {
            var project = new Project(path) { Name = "Tower", ConnectProjectId = "cp-1", UseCopyInsteadSymbolicLink = true };
            var mapping = new Mapping { Name = "Title block", Source = "Doc", Target = "Env", Type = MappingType.DocumentToEnvironment };
            // Map and SourcePropertyTypes are both keyed by the source name TITLE.
            mapping.Map.Add("TITLE", "DocTitle");
            mapping.SourcePropertyTypes.Add("TITLE", "string");
            project.Add(mapping);

            var work = new ProjectFolder { Name = "Work", FolderRole = FolderRole.WorkingFolder, AttributeMapping = mapping,
                MappedRepositoryFolder = DmsRef(@"pw:\\srv\Tower\Work", "dms:f1") };
            var models = new ProjectFolder { Name = "Models", FolderRole = FolderRole.PublishFolder, CreateVersionsOnPublish = true,
                MappedRepositoryFolder = DmsRef(@"pw:\\srv\Tower\Work\Models", "dms:f2") };
            work.Add(models);
            project.Add(work);

            var plan = new ProjectItem { Name = "Plan", Document = DmsRef(@"pw:\\srv\Tower\Work\Plan.rvt", "dms:d1"),
                Phase = Phase.Shared, Suitability = Suitability.S2, DmsVersion = "B", DmsVersionSeq = 7, AttributeMapping = mapping };
            plan.ItemTags.Add("arch");
            var model = new ProjectItem { Name = "Model", Document = DmsRef(@"pw:\\srv\Tower\Work\Models\Model.rvt", "dms:d2"),
                Discipline = DisciplineType.Structure };
            // Each item is added both to the project and to its own folder.
            project.Add(plan);
            project.Add(model);
            work.Add(plan);
            models.Add(model);

            var person = new Person { Name = "Ann", ProjectWiseUser = "ann" };
            // Roles and phases of interest are dictionaries whose keys and values are the same
            // enum member.
            person._roles.Add(Role.Architect, Role.Architect);
            person._roles.Add(Role.Client, Role.Client);
            person._phasesOfInterest.Add(Phase.Published, Phase.Published);
            project.Add(person);
            return project;
        }

        [Fact]
        public void SavedPackageLoadsBackEqualAndAnswersLookups()
        {
            var path = Path.Combine(_dir, "Tower" + Project.Ext);
            var saved = MakeProject(path);
            // Save writes to the path given to the constructor and reports success as true.
            Assert.True(saved.Save());

            var loaded = new Project(path);
            // Load returns a map from object id to loaded object, which is checked below for the
            // plan item.
            var objects = loaded.Load();

            Assert.Equal("Tower", loaded.Name);
            Assert.Equal("cp-1", loaded.ConnectProjectId);
            Assert.True(loaded.UseCopyInsteadSymbolicLink);
            // The version stored in the file is the current Project.Version.
            Assert.Equal(Project.Version, loaded.LoadedVersion);

            var mapping = Assert.Single(loaded.Mappings);
            Assert.Equal(saved.Mappings.Single().Id, mapping.Id);
            Assert.Equal("DocTitle", mapping.Map["TITLE"]);
            Assert.Equal("string", mapping.SourcePropertyTypes["TITLE"]);
            Assert.Equal(MappingType.DocumentToEnvironment, mapping.Type);

            var work = Assert.Single(loaded.Folders);
            Assert.Equal("Work", work.Name);
            // Assert.Same shows that the folder refers to the one loaded mapping instance, not to
            // a copy.
            Assert.Same(mapping, work.AttributeMapping);
            Assert.Same(loaded, work.Project);
            var models = Assert.Single(work.Folders);
            Assert.Same(work, models.ParentFolder);
            Assert.True(models.CreateVersionsOnPublish);
            Assert.Equal(FolderRole.PublishFolder, models.FolderRole);
            // GetAllFolders lists a parent before its subfolders.
            Assert.Equal(new[] { "Work", "Models" }, loaded.GetAllFolders().Select(f => f.Name));

            var plan = Assert.Single(work.Items);
            Assert.Same(work, plan.ParentFolder);
            Assert.Same(mapping, plan.AttributeMapping);
            Assert.Equal(7, plan.DmsVersionSeq);
            Assert.Equal("B", plan.DmsVersion);
            Assert.Equal(Phase.Shared, plan.Phase);
            Assert.Equal(Suitability.S2, plan.Suitability);
            Assert.Equal("arch", Assert.Single(plan.ItemTags));
            Assert.True(plan.IsPwMapped);
            Assert.Equal("Plan.rvt", plan.Document.FileName);
            Assert.Equal(DisciplineType.Structure, Assert.Single(models.Items).Discipline);
            Assert.Equal(saved.ItemsFlat.Select(i => i.ModelId), loaded.ItemsFlat.Select(i => i.ModelId));
            // Model ids survive the round trip, and GetNextModelId gives the same value before and
            // after, so numbering continues from where the saved project stopped.
            Assert.Equal(saved.GetNextModelId(), loaded.GetNextModelId());

            var person = Assert.Single(loaded.Persons);
            Assert.Equal("ann", person.ProjectWiseUser);
            // Roles are sorted before joining, so the check does not depend on the order in which
            // they load.
            Assert.Equal("Architect,Client", string.Join(",", person.Roles.OrderBy(r => r)));
            Assert.Equal(Phase.Published, person._phasesOfInterest.Keys.Single());

            Assert.Same(plan, objects[plan.Id]);
            // Path lookup ignores case: the upper-case path still finds the plan.
            Assert.Same(plan, loaded.GetItemByPath(@"PW:\\SRV\Tower\Work\Plan.rvt"));
            Assert.Same(plan, loaded.GetItemByPathAndFolder(@"pw:\\srv\Tower\Work\Plan.rvt", FolderRole.WorkingFolder));
            // The item's folder must also have the given role. Plan sits in a working folder, so
            // asking for PublishFolder gives null.
            Assert.Null(loaded.GetItemByPathAndFolder(@"pw:\\srv\Tower\Work\Plan.rvt", FolderRole.PublishFolder));
            Assert.Same(models.Items.Single(), loaded.GetItemByOdmaid("dms:d2"));
            Assert.Null(loaded.GetItemByOdmaid("dms:none"));
            Assert.Same(models, loaded.GetFolderByOdmaid("dms:f2"));
            // Folder lookup by path ignores case too, and an unknown path gives null.
            Assert.Same(models, loaded.GetFolderByPath(@"pw:\\srv\tower\work\models"));
            Assert.Null(loaded.GetFolderByPath(@"pw:\\srv\tower\other"));
        }

        [Fact]
        public void ItemWrittenBeforeClassificationLoadsAsUndefined()
        {
            var stream = new MemoryStream();
            // SaveAs writes the package into the stream, which is then reopened as a package to
            // edit in place.
            MakeProject(null).SaveAs(stream);
            using (var package = Package.Open(stream, FileMode.Open, FileAccess.ReadWrite))
            {
                // All items are stored as child elements of the one Item/Item.xml part. Removing
                // the four attributes from each element leaves items with no classification.
                var part = package.GetParts().Single(p => p.Uri.ToString().EndsWith("Item/Item.xml"));
                var doc = new XmlDocument();
                using (var s = part.GetStream()) doc.Load(s);
                foreach (XmlElement item in doc.DocumentElement.ChildNodes)
                    foreach (var name in new[] { "Category", "Phase", "InformationType", "Suitability" })
                        item.RemoveAttribute(name);
                // FileMode.Create replaces the part's content instead of writing over the start of
                // the old data.
                using (var s = part.GetStream(FileMode.Create)) doc.Save(s);
            }

            var loaded = new Project();
            // Plan was saved as Shared and S2, so its Undefined Phase and Suitability here come
            // only from the removed attributes.
            loaded.Load(stream);
            var plan = loaded.ItemsFlat.Single(i => i.Name == "Plan");
            Assert.Equal(Phase.Undefined, plan.Phase);
            Assert.Equal(Suitability.Undefined, plan.Suitability);
            Assert.Equal(DisciplineType.Undefined, plan.Discipline);
            Assert.Equal(InformationType.Undefined, plan.Type);
        }

        [Fact]
        public void MappingOfTwoAttributesToOneTypedTargetLoadsBack()
        {
            var path = Path.Combine(_dir, "Tower" + Project.Ext);
            var project = new Project(path) { Name = "Tower" };
            var mapping = new Mapping { Name = "Title block", Source = "Doc", Target = "Env", Type = MappingType.DocumentToEnvironment };
            mapping.Map.Add("TITLE", "DocTitle");
            // Two source attributes map to the same target, whose type and display name are each
            // stored once under the target name.
            mapping.Map.Add("NAME", "DocTitle");
            mapping.TargetPropertyTypes.Add("DocTitle", "string");
            mapping.TargetDisplayNames.Add("DocTitle", "Title");
            project.Add(mapping);
            Assert.True(project.Save());

            var loaded = new Project(path);
            loaded.Load();
            var map = Assert.Single(loaded.Mappings);
            Assert.Equal("DocTitle", map.Map["NAME"]);
            Assert.Equal("string", map.TargetPropertyTypes["DocTitle"]);
            Assert.Equal("Title", map.TargetDisplayNames["DocTitle"]);
        }

        [Fact]
        public void MovesTopFolderAfterAnotherOrFirst()
        {
            var project = new Project();
            var a = new ProjectFolder { Name = "A" }; var b = new ProjectFolder { Name = "B" }; var c = new ProjectFolder { Name = "C" };
            project.Add(a); project.Add(b); project.Add(c);

            // With c as the second argument, a is placed after c, so A B C becomes B C A. With
            // null, a goes first, so B C A becomes A B C.
            Assert.True(project.MoveChlidFolderBefore(a, c));
            Assert.Equal("BCA", string.Concat(project.Folders.Select(f => f.Name)));
            Assert.True(project.MoveChlidFolderBefore(a, null));
            Assert.Equal("ABC", string.Concat(project.Folders.Select(f => f.Name)));
            // A folder that is not in the project is not moved, and false is returned.
            Assert.False(project.MoveChlidFolderBefore(new ProjectFolder(), b));
        }
    }
}
