/*
 * Maps a generic service instance of class File in the ProjectShare schema onto typed properties
 * that read and write its property dictionary. The constructors cover three uses by the API: an
 * id-only shell for partial updates such as lock, unlock and delete, a new file linked to its
 * parent folder, and a wrapper around an instance the service returned.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using PwdiProjectPresentation.Utils;

namespace PwdiProjectPresentation.ProjectShare
{
    public class PsFile : BaseInstanceAdapter, IFileInformation
    {
        /// <summary>
        /// Starts with an empty property bag, so a partial update carries only the properties the
        /// caller sets afterwards.
        /// </summary>
        public PsFile(string id)
        {
            _instance = new Instance
            {
                instanceId = id,
                schemaName = "ProjectShare",
                className = "File",
                properties = new Dictionary<string, object>()
            };
        }

        /// <summary>
        /// FileExists starts false and is switched to true by a later request once the content has
        /// been uploaded. The backward FolderHasContent relation names parentFolderId as the
        /// containing folder.
        /// </summary>
        public PsFile(string name, long size, string parentFolderId)
        {
            _instance = new InstanceWithRelations
            {
                className = "File",
                schemaName = "ProjectShare",
                properties = new Dictionary<string, object>
                {
                    { "FileExists", false },
                    {"Size", size.ToString() },
                    {"Name", name }
                },
                relationshipInstances = new List<Relation>
                {
                    new Relation
                    {
                        className = "FolderHasContent",
                        schemaName = "ProjectShare",
                        direction = "backward",
                        relatedInstance = new InstanceMoniker
                        {
                            className = "Folder",
                            schemaName = "ProjectShare",
                            instanceId = parentFolderId
                        }
                    }
                }
            };
        }

        public PsFile(Instance instance)
        {
            _instance = instance;
        }

        /// <summary>
        /// The getter unboxes directly, so a missing or null Locked value throws; the setter adds
        /// or overwrites the key.
        /// </summary>
        public bool Locked
        {
            get { return (bool) _instance.properties["Locked"]; }
            set { _instance.properties["Locked"] = value; }
        }

        public bool FileExists
        {
            get { return (bool)_instance.properties["FileExists"]; }
            set { _instance.properties["FileExists"] = value; }
        }

        public long Size
        {
            get { return (long) _instance.properties["Size"]; }
            set { _instance.properties["Size"] = value; }
        }

        /// <summary>
        /// as string yields null when the stored value is not a string instead of throwing.
        /// </summary>
        public string ModifiedTimeStamp => _instance.properties["ModifiedTimeStamp"] as string;

        public string ModifiedBy => _instance.properties["ModifiedBy"] as string;

        public string Path
        {
            get { return _instance.properties["Path"] as string; }
            set { _instance.properties["Path"] = value; }
        }

        public string AccessUrl => _instance.properties["AccessUrl"] as string;

        public string Name
        {
            get { return _instance.properties["Name"] as string; }
            set { _instance.properties["Name"] = value; }
        }

        public string Description
        {
            get { return _instance.properties["Description"] as string; }
            set { _instance.properties["Description"] = value; }
        }

        /// <summary>
        /// The getter accepts only entries that are Dictionary&lt;string, object&gt; with both Name
        /// and Value and skips any others; values are converted with ToString, so {Name:"A",
        /// Value:5} becomes Name "A", Value "5". The setter stores the list as given.
        /// </summary>
        public List<CustomProperty> CustomProperties
        {
            get
            {
                var result = new List<CustomProperty>();
                object properties;
                if (_instance.properties.TryGetValue("CustomProperties", out properties) && properties is IEnumerable)
                {
                    foreach (var property in properties as IEnumerable)
                    {
                        var propertyAsDictionary = property as Dictionary<string, object>;
                        object name;
                        object value;
                        if (propertyAsDictionary != null && propertyAsDictionary.TryGetValue("Name", out name) &&
                            propertyAsDictionary.TryGetValue("Value", out value))
                        {
                            result.Add(new CustomProperty
                            {
                                Name = name.ToString(),
                                Value = value.ToString()
                            });
                        }
                    }
                }
                return result;
            }
            set { _instance.properties["CustomProperties"] = value; }
        }

        public string InstanceId => _instance.instanceId;

        /// <summary>
        /// Guid.Empty stands in for any instance id that does not parse as a GUID.
        /// </summary>
        public Guid InstanceGuidId
        {
            get { return Guid.TryParse(InstanceId, out var guidId) ? guidId : Guid.Empty; }
        }
    }
}
