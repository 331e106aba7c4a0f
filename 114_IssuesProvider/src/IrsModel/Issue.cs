/*
 * Wraps one backend instance (a property dictionary plus relationships) as an issue, either loaded
 * from the server or newly built with a FormData link to a form. Attachments, comments, form
 * definition and workflow are fetched lazily through IrsClient and the project and cached in
 * fields; calls that change attachments or comments clear the matching cache so the next read
 * fetches again. Before a save, PreparePropValuesToSaveRequest rewrites the property dictionary in
 * place in a fixed order. Subject, model, status and bounding box are read and written straight as
 * property entries, and grid items are rebuilt from ArrayList-valued properties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Script.Serialization;

namespace IssuesProvider.IrsModel
{
    public class Issue : BaseInstanceAdapter
    {
        /// <summary>
        /// Used to look up issue classes, form definitions and workflows, and exposed through
        /// Project.
        /// </summary>
        private readonly IrsProject _project;
        /// <summary>
        /// Id of the form linked by the first relationship. It stays null when a loaded instance
        /// has no relationships, and is then only used as a failed match in FormDefinition.
        /// </summary>
        private readonly string _formId;

        /// <summary>
        /// Lazy cache. Null means not loaded yet or cleared after a change.
        /// </summary>
        private List<Attachment> _attachments;
        private List<Comment> _comments;
        private FormDefinition _formDefinition;
        private Workflow _workflowDef;

        // existing issue, loaded from the backend
        public Issue(Instance instance, IrsProject project)
        {
            // _instance comes from BaseInstanceAdapter and holds the property dictionary that
            // every accessor below reads and writes.
            _instance = instance;
            _project = project;

            // can be instance of Issue or Action, but typecast looks cleaner
            var irsInst = instance as InstanceWithRelatedInstance;
            // issue might have been created manually from existing instance
            // in that case FormDefinition will be attmpted to find during first access
            if (irsInst != null && irsInst.relationshipInstances.Any())
                _formId = irsInst.relationshipInstances.First().relatedInstance.instanceId;
        }

        // new issue
        public Issue(string className, FormDefinition formdef, string subject, string model, IrsProject project)
        {
            _project = project;
            // formdef must not be null. Its FormId is stored here and also used as the related
            // instance id, so FormDefinition later matches this same form.
            _formId = formdef.FormId;

            // The new instance is marked changeState "new" and starts with four properties. The
            // form is linked by a forward FormData relation to a Form instance in the
            // Forms_EC_Mapping schema.
            _instance = new NewInstanceWithRelations()
            {
                className = className,
                schemaName = "DynamicSchema",
                changeState = "new",
                properties = new Dictionary<string, object>()
                {
                    {"_Classification", formdef.Classification},
                    {"_Discipline", formdef.Discipline},
                    {"_ContainerId", model},
                    {"_Subject", subject},
                },
                relationshipInstances = new List<Relation>()
                {
                    new Relation()
                    {
                        className = "FormData",
                        schemaName = "DynamicSchema",
                        direction = "forward",
                        relatedInstance = new InstanceMoniker()
                        {
                            className = "Form",
                            instanceId = formdef.FormId,
                            schemaName = "Forms_EC_Mapping"
                        }
                    }
                },
            };
        }

        public IrsProject Project { get { return _project; }}

        public IEnumerable<Attachment> Attachments
        {
            get
            {
                // Fetched once. Only response entries flagged IsAttachment are kept, each wrapped
                // with this issue as owner.
                if (null == _attachments)
                {
                    var resp = IrsClient.GetAttachmentByIssue(this);
                    _attachments = resp.Instances.Where(at => at.IsAttachment).Select(at=>at.Attachment(this)).ToList();
                }
                return _attachments;
            }
        }

        public IEnumerable<Comment> Comments
        {
            get
            {
                if (null == _comments)
                {
                    var resp = IrsClient.GetCommentByIssue(this);
                    // Only the relationships of the first returned instance are read, and their
                    // related instances flagged IsComment become the list.
                    _comments = resp.InstancesWithRelatedInstance.instances.First().
                        relationshipInstances.Where(at => at.relatedInstance.IsComment).
                        Select(at => at.relatedInstance.Comment).ToList();
                }
                return _comments;
            }
        }

        public IEnumerable<AuditRecord> AuditRecords
        {
            get
            {
                // Not cached, so every read makes a new request. A null or empty instance list
                // gives an empty list instead of a First() call.
                var resp = IrsClient.GetAuditTrail(this);
                var records = resp.InstancesWithRelatedInstance.instances != null && resp.InstancesWithRelatedInstance.instances.Any()
                    ? resp.InstancesWithRelatedInstance.instances.First().
                    relationshipInstances.Where(at => at.relatedInstance.IsAuditRecord).
                    Select(at => at.relatedInstance.AuditRecord).ToList()
                    : new List<AuditRecord>();

                return records;
            }
        }

        public bool AddComment(string text)
        {
            var comment = new Comment(this, text);
            
            // The cache is cleared whatever the outcome. The result is true only for 200 OK.
            var resp = IrsClient.CreateComment(this, comment);

            _comments = null;
            return resp.StatusCode == System.Net.HttpStatusCode.OK;
        }

        public bool AddWorkflowComment(string text, Transition stTrans)
        {
            // A null transition returns false and leaves the instance unchanged.
            if (null == stTrans)
                return false;

            // The comment records the move from the transition's start to its first end state.
            var comment = new WorkflowComment(stTrans.Start, stTrans.End[0], text, _instance.schemaName);

            // No request is made here. The comment exists only as a backward _InstanceComments
            // relation on a copy that replaces _instance, which is why the comments cache is
            // cleared.
            var iwr = InstanceWithRelations.FromInstance(_instance);
            iwr.relationshipInstances.Add(new Relation
            {
                className = "_InstanceComments",
                schemaName = _instance.schemaName,
                direction = "backward",
                relatedInstance = comment.Instance
            });

            _instance = iwr;
            _comments = null;

            return true;
        }
        public bool AddAttachment(string name, string caption, byte[] attachmentData, string binding)
        {
            // Two steps: create the attachment record, expecting 201 Created, then upload the
            // bytes to the created record.
            var at = new Attachment(this, name, caption, binding);

            var resp = IrsClient.CreateAttachment(this, at);

            if (resp.StatusCode != System.Net.HttpStatusCode.Created)
            {
                // The error body is parsed as a string dictionary and its "errorMessage" entry is
                // logged and shown in a message box. Dispatcher.Invoke runs this synchronously on
                // the UI thread.
                var responseRes = new JavaScriptSerializer().Deserialize<Dictionary<string, string>>(resp.ResponseString.Result);

                ProviderUtils.CurrentApp.Dispatcher.Invoke(() =>
               {
                   ((IMessageProvider)ProviderUtils._sessionProvider).LogMessage(LocalizedStrings.FailedToCreateAttachmentMessage + responseRes["errorMessage"], LogSeverity.Error, false, null);
                   IrsClient.MsgProvider.MsgBox(responseRes["errorMessage"], LocalizedStrings.FailedToCreateAttachmentMessage, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
               });


                return false;
            }

            // The cache is cleared only once creation is confirmed. The upload targets the
            // server's created instance, and the final result depends only on the upload returning
            // 200 OK.
            var created = resp.ChangedInstance;

            if (!created.instanceAfterChange.IsAttachment)
                return false;
            _attachments = null;
            var at2 = new Attachment(this, created.instanceAfterChange);
            var resp2 = IrsClient.UpdateAttachmentFile(this, at2, attachmentData);

            return resp2.StatusCode == System.Net.HttpStatusCode.OK;
        }
        public bool AddAttachment(string name, string caption, byte[] attachmentData)
        {
            // Same as the four-argument overload with a null binding.
            return AddAttachment(name, caption, attachmentData, null);
        }

        public bool RemoveAttachment(Attachment attachment)
        {
            // The cache is cleared even when the delete fails, so the next read shows the server's
            // state.
            var resp = IrsClient.DeleteAttachment(this, attachment);
            _attachments = null;
            return resp.StatusCode == System.Net.HttpStatusCode.OK;
        }

        public bool RemoveComment(Comment comment)
        {
            // As with attachments, comments are refetched on the next read whatever the status.
            var resp = IrsClient.DeleteComment(this, comment);
            _comments = null;
            return resp.StatusCode == System.Net.HttpStatusCode.OK;
        }

        public FormDefinition FormDefinition
        {
            get
            {
                if (null == _formDefinition)
                {
                    // The issue class is found by the instance's className. If the class has
                    // exactly one form definition, it is used. Otherwise the one whose FormId
                    // equals _formId is used. If none matches, the first approved one is used,
                    // then the first of all, and a warning naming the issue's _IdNumber is logged.
                    // For example, with three definitions, no id match and the second approved,
                    // the second is chosen.
                    var cls = _project.GetIssueClasses().FirstOrDefault(c => c.ClassName == _instance.className);
                    var fds = _project.GetFormDefinitionByClass(cls);
                    _formDefinition = (fds.Count != 1)
                        ? fds.FirstOrDefault(fd => fd.FormId == _formId)
                        : fds.First();

                    if (_formDefinition == null)
                    {
                        _formDefinition = fds.FirstOrDefault(fd => fd.IsApproved);

                        if (_formDefinition == null)
                            _formDefinition = fds.FirstOrDefault();

                        ProviderUtils.CurrentApp.Dispatcher.Invoke(() =>
                        {
                            ((IMessageProvider) ProviderUtils._sessionProvider).LogMessage(string.Format(LocalizedStrings.FailedToGetNativeFormForIssue_0_, _instance.properties["_IdNumber"], cls.DisplayName), LogSeverity.Warning, true, null);
                        });
                    }
                }
                return _formDefinition;
            }
        }

        public Workflow WorkflowDefinition
        {   get
            {
                // Only a non-null result is cached, so a null workflow is looked up again on the
                // next access.
                if (null != _workflowDef)
                    return _workflowDef;

                var cls = _project.GetIssueClasses().FirstOrDefault(c => c.ClassName == _instance.className);
                _workflowDef = _project.GetWorkflowByClass(cls);
                return _workflowDef;
            }
        }
        
        public void SetState(string stateName)
        {
            // Changes only the local Status property. Nothing is sent until a save.
            _instance.properties["Status"] = stateName;
        }
        
        public string Subject
        {
            get
            {
                object subject;
                // TryGetValue leaves a missing key as null, and "as string" turns a non-string
                // value into null.
                _instance.properties.TryGetValue("_Subject", out subject);
                return subject as string;
            }
            set
            {
                _instance.properties["_Subject"] = value;
            }
        }

        public string ModelName
        {
            get
            {
                object subject;
                _instance.properties.TryGetValue("_ContainerId", out subject);
                return subject as string;
            }
            set
            {
                _instance.properties["_ContainerId"] = value;
            }
        }

        public bool ValidatePropValueType(string propName, object propValue)
        {
            // Only _AssignedUsers is checked (case-insensitive) and must be an array or ArrayList.
            // Every other property passes.
            if (propName.Equals("_AssignedUsers", StringComparison.OrdinalIgnoreCase))
                return (propValue is Array || propValue is System.Collections.ArrayList);
            return true;
        }

        internal void PreparePropValuesToSaveRequest(bool isNew)
        {
            // The order matters. Dates and multi lists become strings before empty strings are
            // nulled, and pruning runs last on what remains. For a new issue, "_Subject" = ""
            // becomes null and is then removed.
            ConvertDatesToString();
            ConvertMultToString();
            EmptyStringsToNulls(isNew);
            ValidateEditableProps(isNew);
        }

        private void ConvertDatesToString()
        {
            // ToList takes a snapshot so the dictionary can be changed during the loop. "o" is the
            // ISO 8601 round-trip format.
            foreach (var prop in Instance.properties.ToList())
            {
                if (prop.Value is DateTime)
                    Instance.properties[prop.Key] = ((DateTime) prop.Value).ToString("o");
            }
        }


        /// <summary>
        /// Convert ArrayListto a comma-separated string for properties ending with _multi
        /// Properties such as IfcClass__multi will otherwise cause a JSON serialization error
        /// </summary>
        private void ConvertMultToString()
        {
            foreach (var prop in Instance.properties.ToList())
            {
                // Only ArrayList values whose key ends in "_multi" or starts with "multi_" are
                // joined. For example, {"A","B",3} becomes "A,B,3", and an empty list becomes "".
                if ((!prop.Key.EndsWith("_multi") && !prop.Key.StartsWith("multi_")) || !(prop.Value is System.Collections.ArrayList))
                    continue;

                var strValue = "";
                var isFirst = true;
                foreach (var item in prop.Value as System.Collections.ArrayList)
                {
                    if (!isFirst)
                        strValue += ",";

                    strValue += item.ToString();

                    isFirst = false;
                }

                Instance.properties[prop.Key] = strValue;
            }
        }

        private void EmptyStringsToNulls(bool isNew)
        {
            foreach (var prop in Instance.properties.ToList())
            {
                var sval = prop.Value as string;

                // Empty strings become null for every issue. For a new issue, every null entry,
                // including ones that were null already, is then removed. Existing issues keep
                // their null entries.
                if (sval == string.Empty)
                    Instance.properties[prop.Key] = null;
                if (isNew && null == Instance.properties[prop.Key])
                    Instance.properties.Remove(prop.Key);
            }
        }
        
        private void ValidateEditableProps(bool isNew)
        {
            // for new issue, remove props that not in the "initial" state config ()
            if (isNew && (null != _workflowDef))
            {
                var status = _instance.properties.ContainsKey("Status") ? _instance.properties["Status"] as string : string.Empty;
                var st = WorkflowDefinition.States.FirstOrDefault(s => s.Name == status);
                // state might be not present if we are creating new issue and "new" state is not set explicitly
                if (null == st)
                    st = WorkflowDefinition.UninitializedState;

                // should not be getting here if no editable props for the "initial" state...
                if (null == st || null == st.EditableProperties || !st.EditableProperties.Any())
                    return;

                // remove all props not editable in the "initial" state
                foreach (var prop in Instance.properties.ToList())
                {
                    if (!st.EditableProperties.Contains(prop.Key))
                        Instance.properties.Remove(prop.Key);
                }
            }
        }

        public bool UpdateServerCopy()
        {
            // Properties are rewritten in place before sending. A failure is logged, an exception
            // thrown while logging is swallowed, and the result is true only for 200 OK.
            PreparePropValuesToSaveRequest(false);
            var resp = IrsClient.UpdateIssue(this);
            
            if (resp.StatusCode!= System.Net.HttpStatusCode.OK)
                try
                {
                    ((IMessageProvider)ProviderUtils._sessionProvider).LogMessage("Failed to update issue: " + resp.AsError.errorMessage, LogSeverity.Error, false, null);
                }
                catch (Exception exc)
                {
                    exc.ToString();
                }

            return resp.StatusCode == System.Net.HttpStatusCode.OK;
        }

        public bool Reload()
        {
            // _instance is replaced only when the status is 200 and exactly one instance comes
            // back. The caches are not cleared.
            var resp = IrsClient.GetIssue(this);
            if (resp.StatusCode == System.Net.HttpStatusCode.OK && 1 == resp.Instances.Count())
            {
                _instance = resp.Instances.First();
                return true;
            }
            return false;
        }

        private Point3D ToPoint(Dictionary<string, object> point)
        {
            return new Point3D()
            {
                X = Convert.ToDouble(point["x"]),
                Y = Convert.ToDouble(point["y"]),
                Z = Convert.ToDouble(point["z"])
            };
        }

        private Dictionary<string, object> FromPoint(Point3D point)
        {
            var res = new Dictionary<string, object>()
            {
                {"x", point.X},
                {"y", point.Y},
                {"z", point.Z}
            };
            
            return res;
        }

        public Point3D MinPoint
        {
            get
            {
                // A missing bounding-box entry reads as Point3D.NotSet rather than failing.
                if (!_instance.properties.ContainsKey("BBoxLowElement"))
                    return Point3D.NotSet;
                return ToPoint(_instance.properties["BBoxLowElement"] as Dictionary<string, object>);
            }
            set
            {
                _instance.properties["BBoxLowElement"] = FromPoint(value);
                    
            }
        }
        
        public Point3D MaxPoint
        {
            get
            {
                if (!_instance.properties.ContainsKey("BBoxHighElement"))
                    return Point3D.NotSet;
                return ToPoint(_instance.properties["BBoxHighElement"] as Dictionary<string, object>);
            }
            set
            {
                _instance.properties["BBoxHighElement"] = FromPoint(value);

            }
        }

        public Cube Cube
        {
            get
            {
                // A new Cube is built on each read. The setter writes both corners as separate
                // properties.
                return new Cube() { Min = MinPoint, Max = MaxPoint };
            }
            set
            {
                MinPoint = value.Min;
                MaxPoint = value.Max;
            }
        }

        public string GridItemsClass
        {
            get
            {
                // The class of the first grid item, or null when there are none.
                var inst = GetGridItems().FirstOrDefault();
                return null == inst ? null : inst.className;
            }
        }

        public List<Instance> GetGridItems()
        {
            var resp = new List<Instance>();

            // Each ArrayList-valued property is a collection of grid rows. Keys ending in
            // "__multi" or starting with "multi_" are skipped, as are keys starting with
            // "_AssignedUsers" (case-insensitive).
            var multCollections = _instance.properties.Where(p => (p.Value is System.Collections.ArrayList));

            foreach (var mults in multCollections)
            {
                foreach (var item in (mults.Value as System.Collections.ArrayList))
                {
                    if (mults.Key.EndsWith("__multi") || mults.Key.StartsWith("multi_"))
                        continue;
                    if (mults.Key.StartsWith("_AssignedUsers", StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                       
                    }

                    var props = item as Dictionary<string, object>;
                    // Each row's dictionary becomes an Instance built from the property key, this
                    // issue's schema name and the row's properties.
                    var inst = IssuesProvider.Instance.FromPropertiesWithId(mults.Key, Instance.schemaName, props);
                    resp.Add(inst);
                }
            }

            return resp;
        }

        public string AsJsonListForRender()
        {
            var jsSerializer = new JavaScriptSerializer();

            // The issue instance comes first, followed by its grid items, wrapped in nested
            // "instances" objects for serialization.
            var instances = new List<Instance>() { _instance };
            instances.AddRange(GetGridItems());
            var jsList = new InstanceListWrapper {instances = new InstanceList { instances = instances}};

            return jsSerializer.Serialize(jsList);   
        }
    }
}
