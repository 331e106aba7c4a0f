// Stand-in for the DMS client's folder, environment and attribute operations over the folder-tree data source
// (see DataSource.cs): folder properties are the key=value lines of `.project`, document attributes the
// `attr.<name>=` lines of the document's properties.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DmsApi;
using DmsApi.Interfaces;

namespace PwIntegrationProvider
{
    internal class FolderOperations : IFolderOperations, IEnvironmentOperations, IAttributeOperations
    {
        internal static readonly DmsApi.Environment DefaultEnvironment = new DmsApi.Environment() { Id = 1, Name = "attributes" };
        const string AttrPrefix = "attr.";
        const string ConnectedProjectKey = "connectedproject";
        readonly Provider m_provider;
        DataSource Data { get { return m_provider.Data; } }

        public FolderOperations(Provider provider)
        {
            m_provider = provider;
        }

        public string Create(string parentFolderOdmaid, string folderName)
        {
            string parent = Data.FolderDir(parentFolderOdmaid);
            if (parent == null || string.IsNullOrEmpty(folderName)) return null;
            return Data.CreateFolder(parent, folderName);
        }

        public string GetMoniker(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            return dir == null ? null : Data.Moniker(dir);
        }

        public List<string> GetChilds(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null) return new List<string>();
            return Directory.GetDirectories(dir).Where(d => !Path.GetFileName(d).StartsWith(".")).OrderBy(d => d, StringComparer.Ordinal).Select(d => Data.FolderOdmaid(d)).ToList();
        }

        public List<string> GetFiles(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null) return new List<string>();
            return Data.FilesOf(dir).Select(f => Data.DocOdmaid(f)).ToList();
        }

        public List<string> FindDocument(string localDocumentPath)
        {
            List<string> result = new List<string>();
            string odmaid = m_provider.OdmaIdFromPath(localDocumentPath);
            if (odmaid != null) result.Add(odmaid);
            return result;
        }

        public List<string> FindDocument(string folderOdmaid, string documentName)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null) return new List<string>();
            return Data.FilesOf(dir).Where(f => string.Equals(Path.GetFileName(f), documentName, StringComparison.OrdinalIgnoreCase) || Data.DocProps(f)["name"] == documentName)
                .Select(f => Data.DocOdmaid(f)).ToList();
        }

        public List<string> FindDocument(int folderId, string documentName)
        {
            return FindDocument(Data.FolderOdmaid(folderId), documentName);
        }

        public string GetParent(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null || Data.IsRoot(dir)) return null;
            return Data.FolderOdmaid(Path.GetDirectoryName(dir));
        }

        public string GetPath(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            return dir == null ? null : Data.RelativePath(dir).Replace(Path.DirectorySeparatorChar, '/');
        }

        public string GetLocation(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            return dir == null ? null : Data.RelativePath(dir);
        }

        public string GetName(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null) return null;
            if (Data.IsRoot(dir)) return Data.Name;
            return Data.FolderProps(dir)["name"] ?? Path.GetFileName(dir);
        }

        public string GetParentProject(string folderOdmaid)
        {
            string parent = GetParent(folderOdmaid);
            while (parent != null && !IsProject(parent)) parent = GetParent(parent);
            return parent;
        }

        public bool IsProject(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            return dir != null && !Data.IsRoot(dir);
        }

        public List<ProjectFolderProperty> GetProperties(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null || Data.IsRoot(dir)) return new List<ProjectFolderProperty>();
            return Data.FolderProps(dir).Items.Where(kv => kv.Key != "id")
                .Select(kv => new ProjectFolderProperty() { Name = kv.Key, DisplayName = kv.Key, Value = kv.Value }).ToList();
        }

        public bool SetProperties(string folderOdmaid, List<ProjectFolderProperty> props)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null || Data.IsRoot(dir)) return false;
            Props p = Data.FolderProps(dir);
            foreach (ProjectFolderProperty prop in props) if (prop.Name != "id") p[prop.Name] = prop.Value;
            p.Save();
            return true;
        }

        public Guid GetConnectedProject(string folderOdmaid)
        {
            string dir = Data.FolderDir(folderOdmaid);
            Guid guid;
            if (dir == null || !Guid.TryParse(Data.FolderProps(dir)[ConnectedProjectKey], out guid)) return Guid.Empty;
            return guid;
        }

        public bool SetConnectedProject(string folderOdmaid, Guid connectedProject)
        {
            return SetConnected(folderOdmaid, connectedProject.ToString());
        }

        public bool ResetConnectedProject(string folderOdmaid)
        {
            return SetConnected(folderOdmaid, null);
        }

        bool SetConnected(string folderOdmaid, string value)
        {
            string dir = Data.FolderDir(folderOdmaid);
            if (dir == null || Data.IsRoot(dir)) return false;
            Props p = Data.FolderProps(dir);
            p[ConnectedProjectKey] = value;
            p.Save();
            return true;
        }

        public string CopyFolder(string sourceFolderOdmaid, string destinationFolderOdmaid)
        {
            string source = Data.FolderDir(sourceFolderOdmaid);
            string dest = Data.FolderDir(destinationFolderOdmaid);
            if (source == null || dest == null) return null;
            string copy = Data.CreateFolder(dest, Path.GetFileName(source));
            foreach (string file in Data.FilesOf(source))
            {
                string target = Path.Combine(Data.FolderDir(copy), Path.GetFileName(file));
                if (File.Exists(target)) continue;
                File.Copy(file, target);
                Props p = Data.DocProps(target);
                foreach (var kv in Data.DocProps(file).Items.ToList()) p[kv.Key] = kv.Value;
                p["id"] = Data.NextDocumentId().ToString();
                p["state"] = "in";
                p["outuser"] = null;
                p["outpath"] = null;
                p.Save();
            }
            foreach (string child in GetChilds(sourceFolderOdmaid)) CopyFolder(child, copy);
            return copy;
        }

        // ---- IEnvironmentOperations: one environment whose attributes are the attr.<name> lines in use

        public List<EnvironmentAttribute> GetAttributeDefinitions(DmsApi.Environment env)
        {
            return Data.AllDocuments().SelectMany(f => Data.DocProps(f).Items).Where(kv => kv.Key.StartsWith(AttrPrefix))
                .Select(kv => kv.Key.Substring(AttrPrefix.Length)).Distinct().OrderBy(n => n, StringComparer.Ordinal)
                .Select(n => new EnvironmentAttribute() { Name = n, DisplayName = n, Type = typeof(string) }).ToList();
        }

        public List<EnvironmentAttribute> GetDocumentAttributes(DmsApi.Environment env, string odmaid)
        {
            string file = Data.DocFile(odmaid);
            if (file == null) return new List<EnvironmentAttribute>();
            return Data.DocProps(file).Items.Where(kv => kv.Key.StartsWith(AttrPrefix))
                .Select(kv => new EnvironmentAttribute() { Name = kv.Key.Substring(AttrPrefix.Length), DisplayName = kv.Key.Substring(AttrPrefix.Length), Type = typeof(string), Value = kv.Value }).ToList();
        }

        public bool SetDocumentAttributes(DmsApi.Environment env, string odmaid, List<EnvironmentAttribute> attrs)
        {
            string file = Data.DocFile(odmaid);
            if (file == null) return false;
            Props p = Data.DocProps(file);
            foreach (EnvironmentAttribute attr in attrs) p[AttrPrefix + attr.Name] = attr.Value == null ? null : Convert.ToString(attr.Value, System.Globalization.CultureInfo.InvariantCulture);
            p.Save();
            return true;
        }

        public DmsApi.Environment GetFolderEnvironment(string folderOdmaid, List<DmsApi.Environment> knownEnvironments)
        {
            if (Data.FolderDir(folderOdmaid) == null) return null;
            if (knownEnvironments != null) foreach (DmsApi.Environment env in knownEnvironments) if (env.Name == DefaultEnvironment.Name) return env;
            return DefaultEnvironment;
        }

        // ---- IAttributeOperations: attributes in the default mapping are the document's attr.<name> lines

        public string DefaultMapping { get { return DefaultEnvironment.Name; } }

        public void Update(string documenOdmaid, string mappingName)
        {
        }

        public void Refresh(string documenOdmaid, string mappingName)
        {
        }

        public void Set(string documenOdmaid, string mappingName, AttributeInfo attr, bool updateNow)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null || attr == null) return;
            Props p = Data.DocProps(file);
            p[AttrPrefix + attr.Name] = attr.Value;
            p.Save();
        }

        public AttributeInfo Get(string documenOdmaid, string mappingName, AttributeInfo attr, long hierarchyType, long hierarchyOffset)
        {
            string file = Data.DocFile(documenOdmaid);
            if (file == null || attr == null) return null;
            string value = Data.DocProps(file)[AttrPrefix + attr.Name];
            return value == null ? null : new AttributeInfo() { Name = attr.Name, Value = value };
        }

        public bool NeedUpdateOnOpen(string documenOdmaid, string mappingName)
        {
            return false;
        }
    }
}
