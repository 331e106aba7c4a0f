/*
 * Models repository instances that are sent and received as JSON: an instance is a moniker (ID,
 * schema, class) plus a property dictionary and an eTag. Instance compares its className with
 * fixed names to decide what it is. Each typed accessor builds a new wrapper (Comment,
 * FormDefinition, Workflow, ProjectMember, AuditRecord, Attachment) only when the class matches,
 * and returns null otherwise. The ScriptIgnore marks keep these derived members out of AsJson,
 * which serializes the instance inside an InstanceWrapper. The other classes are request and
 * response shapes: new instances with a changeState, instances with relationship lists, and
 * enumerable list wrappers.
 */
using System.Collections;
using System.Collections.Generic;
using IssuesProvider.IrsModel;
using System.Web;
using System.Web.Script.Serialization;

namespace IssuesProvider
{
    /// <summary>
    /// Identifies an instance without its data; Relation uses this moniker alone to point at a
    /// related instance.
    /// </summary>
    public class InstanceMoniker
    {
        public string instanceId { get; set; }
        public string schemaName { get; set; }
        public string className { get; set; }
    }

    public class Instance : InstanceMoniker
    {
        /// <summary>
        /// Holds the instance's field values by name. FromPropertiesWithId and
        /// InstanceWithRelations.FromInstance store the given dictionary itself, so edits made
        /// through either object show up in the other.
        /// </summary>
        public Dictionary<string, object> properties { get; set; }
        public string eTag { get; set; }

        [ScriptIgnore]
        public bool IsAttachment
        {
            // The match is exact and case-sensitive, so "attachment" does not count as an
            // attachment; every Is* check below works the same way.
            get { return className == "Attachment"; }
        }

        /// <summary>
        /// This is a method rather than a property, so the serializer skips it without needing
        /// ScriptIgnore; it returns null unless className is "Attachment".
        /// </summary>
        public Attachment Attachment(Issue issue)
        {
            return IsAttachment ? new Attachment(issue, this) : null;
        }

        [ScriptIgnore]
        public bool IsCivilIssue
        {
            get { return className == "CivilIssue"; }
        }

        [ScriptIgnore]
        public bool IsComment
        {
            get { return className == "_Comment"; }
        }

        //Return a comment object.
        [ScriptIgnore]
        public Comment Comment
        {
            // Builds a fresh Comment on each read, so two reads give two different objects that
            // wrap this same instance.
            get { return IsComment ? new Comment(this) : null; }
        }

        [ScriptIgnore]
        public bool IsFormDefinition
        {
            get { return className == "FormDefinition"; }
        }

        [ScriptIgnore]
        public FormDefinition FormDefinition
        {
            get { return IsFormDefinition ? new FormDefinition(this) : null; }
        }

        [ScriptIgnore]
        public bool IsWorkflowDefinition
        {
            get { return className == "WorkflowDefinition"; }
        }

        [ScriptIgnore]
        public Workflow Workflow
        {
            get { return IsWorkflowDefinition ? new Workflow(this) : null; }
        }

        /// <summary>
        /// Issue classes are not fixed names here, so the caller supplies the class name to compare
        /// against.
        /// </summary>
        public bool IsIssue(string issueClassName)
        {
            return className == issueClassName;
        }

        [ScriptIgnore]
        public bool IsProjectMember
        {
            get { return className == "ProjectMember"; }
        }

        [ScriptIgnore]
        public ProjectMember ProjectMember
        {
            get { return IsProjectMember ? new ProjectMember(this) : null; }
        }

        public Issue AsIssue(IrsProject project)
        {
            // Unlike the other accessors, this does no class check: any instance is wrapped as an
            // Issue.
            return new Issue(this, project);
        }

        [ScriptIgnore]
        public bool IsAuditRecord
        {
            get { return className == "AuditRecord"; }
        }

        [ScriptIgnore]
        public AuditRecord AuditRecord
        {
            get { return IsAuditRecord ? new AuditRecord(this) : null; }
        }

        public string AsJson()
        {
            var serializer = new JavaScriptSerializer();
            // The wrapper gives the JSON an outer object with a single "instance" key around this
            // instance's fields.
            return serializer.Serialize(new InstanceWrapper() { instance = this});
        }

        /// <summary>
        /// props must hold an "id" entry: a missing key throws KeyNotFoundException and a null
        /// value throws on ToString. eTag is left null.
        /// </summary>
        public static Instance FromPropertiesWithId(string className, string schemaName,
            Dictionary<string, object> props)
        {
            return new Instance
            {
                className = className,
                schemaName = schemaName,
                properties = props,
                instanceId = props["id"].ToString()
            };
        }
    }

    public class NewInstance : Instance
    {
        public string changeState { get; set; }
    }

    public class NewInstanceWithRelations : NewInstance
    {
        public List<Relation> relationshipInstances { get; set; }
    }

    public class InstanceWithRelations : Instance
    {
        /// <summary>
        /// The setter is private, so FromInstance is the only way to fill this list, and it always
        /// starts empty.
        /// </summary>
        public List<Relation> relationshipInstances { get; private set; }
        /// <summary>
        /// Copies the moniker and shares the same properties dictionary; eTag is not copied and
        /// stays null.
        /// </summary>
        public static InstanceWithRelations FromInstance(Instance inst)
        {
            return new InstanceWithRelations
            {
                className = inst.className,
                schemaName = inst.schemaName,
                properties = inst.properties,
                instanceId = inst.instanceId,
                relationshipInstances = new List<Relation>()
            };
        }
    }

    public class InstanceWithRelatedInstance : Instance
    {
        /// <summary>
        /// Unlike InstanceWithRelations, each entry here carries the full related Instance, not
        /// just its moniker.
        /// </summary>
        public List<RelatedInstance> relationshipInstances { get; set; }
    }

    public class InstanceList : IEnumerable<Instance>
    {
        public List<Instance> instances { get; set; }

        public IEnumerator<Instance> GetEnumerator()
        {
            // Both enumerators delegate to the list, so enumerating throws NullReferenceException
            // while instances is still null.
            return instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return instances.GetEnumerator();
        }
    }

    public class InstancesWithRelInstancesList : IEnumerable<InstanceWithRelatedInstance>
    {
        public List<InstanceWithRelatedInstance> instances { get; set; }

        public IEnumerator<InstanceWithRelatedInstance> GetEnumerator()
        {
            return instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return instances.GetEnumerator();
        }
    }

    public class InstanceWrapper
    {
        public Instance instance { get; set; }
    }

    public class InstanceListWrapper
    {
        public InstanceList instances { get; set; }
    }
}
