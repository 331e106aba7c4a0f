/*
 * Maps a generic service instance of class Folder in the ProjectShare schema onto typed Name,
 * Description and Path properties. Each constructor shapes the instance for one request: wrapping
 * a returned instance, an id-only shell for renames, a root folder marked with a New change state,
 * and a new child folder linked to an existing parent.
 */
using PwdiProjectPresentation.Utils;
using System;
using System.Collections.Generic;

namespace PwdiProjectPresentation.ProjectShare
{
    public class PsFolder : BaseInstanceAdapter
    {
        public PsFolder(Instance instance)
        {
            _instance = instance;
        }

        /// <summary>
        /// Empty property bag, so a rename sends only Name and any Description the caller sets.
        /// </summary>
        public PsFolder(string id)
        {
            _instance = new Instance
            {
                instanceId = id,
                schemaName = "ProjectShare",
                className = "Folder",
                properties = new Dictionary<string, object>()
            };

        }
        /// <summary>
        /// The root parameter is not read; this overload only builds a root folder. It is marked
        /// with change state "New" and RootFolder true, and the API passes the project id as its
        /// id.
        /// </summary>
        public PsFolder(string id, bool root)
        {
            _instance = new ChangeStateInstance
            {
                instanceId = id,
                schemaName = "ProjectShare",
                className = "Folder",
                changeState = "New",
                properties = new Dictionary<string, object>()
            };
            _instance.properties["RootFolder"] = true;
        }

        /// <summary>
        /// The parent is referenced through a moniker with change state "existing", so the request
        /// links to that folder and does not create it. ContentType is set to "Folder".
        /// </summary>
        public PsFolder(string name, string parentFolderId)
        {
            
            _instance = new InstanceWithRelations
            {
                className = "Folder",
                schemaName = "ProjectShare",
                properties = new Dictionary<string, object>
                {
                    {"ContentType", "Folder"},
                    {"Name", name}
                },
                relationshipInstances = new List<Relation>
                {
                    new Relation
                    {
                        className = "FolderHasContent",
                        schemaName = "ProjectShare",
                        direction = "backward",
                        relatedInstance = new ChangeStateMonikerInstance
                        {
                            className = "Folder",
                            schemaName = "ProjectShare",
                            instanceId = parentFolderId,
                            changeState = "existing"
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Read-only here: Path is only present on instances that the service returned.
        /// </summary>
        public string Path => _instance.properties["Path"] as string;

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
        /// Returns Guid.Empty when the instance id is missing or is not a GUID.
        /// </summary>
        public Guid InstanceGuidId
        {
            get { return Guid.TryParse(_instance.instanceId, out var guidId) ? guidId : Guid.Empty; }
        }
    }
}
