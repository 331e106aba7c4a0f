/*
 * Base for shared-project items whose Path is built by walking up Parent: an item without a parent
 * uses its own Name, and each child adds "/" plus its Name to its parent's Path.
 */
using Bentley.Connect.Client.API.V1;
using PwdiProjectPresentation.ConnectClient;
using System;

namespace PwdiProjectPresentation.ProjectShare
{
    public abstract class ProjectShareObject : PwdiProject.NamedObject
    {
        public ConnectClientAPI ConnectClient { get; protected set; }
        public virtual string Path {
            get
            {
                return Parent == null ? Name : CombinePathWitnName(Parent.Path);
            }
        }
        public Folder Parent { get; protected set; }
        public string IdString { get { return Id.ToString(); } }

        protected static string ResolveProjectIdToNameInPath(string path)
        {
            return PwdiProjectPresentation.ConnectClient.ConnectClient.Instance.ResolveProjectIdToNameInPath(path);
        }
        /// <summary>
        /// Adds a slash only when needed: "A/" and "A" both combine with Name "b" into "A/b".
        /// </summary>
        protected string CombinePathWitnName(string path)
        {
            return path.EndsWith("/") ? path + Name : path + "/" + Name;
        }
    }
}
