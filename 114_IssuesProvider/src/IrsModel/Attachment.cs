/*
 * Wraps a server instance of class "Attachment" so its Name and Caption can be read and written
 * through the shared properties dictionary, and builds new attachment instances tied to an owning
 * Issue. The new-instance constructor marks changeState "new", copies the schema name from the
 * issue, and adds a backward "BaseAttachment" relation to the issue's moniker. The issue is kept
 * so Image can ask IrsClient for the file itself.
 */
using System.Collections.Generic;
using System.Windows.Media.Imaging;

namespace IssuesProvider.IrsModel
{
    public class Attachment : BaseInstanceAdapter
    {
        //used to do the follow-up requests to get the actual file
        private Issue _issue;

        /// <summary>
        /// Stores both references as given with no checks, so a null instance makes Name and
        /// Caption throw when they are used.
        /// </summary>
        public Attachment(Issue issue, Instance instance)
        {
            _instance = instance;
            _issue = issue;
        }

        public string Name
        {
            get
            {
                // A missing key leaves oValue null, and a non-string value also becomes null
                // through "as", so the getter returns null instead of throwing; the setter's
                // indexer adds the key or overwrites it.
                object oValue;
                _instance.properties.TryGetValue("Name", out oValue);
                return oValue as string;
            }
            set
            {
                _instance.properties["Name"] = value;
            }
        }

        public string Caption
        {
            get
            {
                object oValue;
                _instance.properties.TryGetValue("Caption", out oValue);
                return oValue as string;
            }
            set
            {
                _instance.properties["Caption"] = value;
            }
        }

        /// <summary>
        /// issue and issue.Instance must be non-null, because the schema name and the relation
        /// target both come from them.
        /// </summary>
        public Attachment(Issue issue, string fileName, string caption, string binding)
        {
            _issue = issue;
            _instance = new NewInstanceWithRelations()
            {
                className = "Attachment",
                changeState = "new",
                schemaName = issue.Instance.schemaName,
                properties = new Dictionary<string, object>()
                    {
                        {"Caption", caption},
                        {"Name", fileName}
                    },
                relationshipInstances = new List<Relation>()
                {
                    new Relation()
                    {
                        className = "BaseAttachment",
                        schemaName = issue.Instance.schemaName,
                        direction = "backward",
                        relatedInstance = issue.InstanceMoniker
                    }
                }
            };
            // A null or empty binding leaves the key absent rather than storing an empty value;
            // Add cannot collide here because the dictionary was just built without that key.
            if (!string.IsNullOrEmpty(binding))
                _instance.properties.Add("Binding", binding);
        }
        /// <summary>
        /// Chains to the full constructor, so Caption is stored as null and no Binding key is
        /// added.
        /// </summary>
        public Attachment(Issue issue, string fileName)
            : this(issue, fileName, null, null)
        {

        }
        /// <summary>
        /// convenience property to directly display a string that is supposed to be an image file as an image object
        /// </summary>
        public BitmapImage Image
        {
            // Each read calls IrsClient.GetAttachmentFile with the owning issue and this
            // attachment, passing true, and returns the response's Image; this getter keeps no
            // copy between reads.
            get
            {
                IsrResponse response = IrsClient.GetAttachmentFile(_issue, this, true);
                return response.Image;
            }
        }
    }
}
