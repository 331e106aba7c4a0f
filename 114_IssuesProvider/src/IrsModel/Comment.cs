/*
 * Wraps "_Comment" instances, exposing Text, Author and a modified date over the properties
 * dictionary. Comment can wrap an existing instance, or build a new one linked to an issue through
 * a forward "_InstanceComments" relation. WorkflowComment builds a new one with no relation that
 * records a state change, with IsWorkflowNote set true. The protected parameterless constructor
 * lets WorkflowComment assign _instance itself.
 */
using System;
using System.Collections.Generic;

namespace IssuesProvider.IrsModel
{
    public class Comment : BaseInstanceAdapter
    {
        protected Comment()
        { }

        public Comment(Instance instance)
        {
            _instance = instance;
        }

        /// <summary>
        /// issue and issue.Instance must be non-null; the new instance carries only the Text
        /// property and one relation whose target is the issue's moniker.
        /// </summary>
        public Comment(Issue issue, string text)
        {
            _instance = new NewInstanceWithRelations()
                {
                    className = "_Comment",
                    changeState = "new",
                    schemaName = issue.Instance.schemaName,
                    properties = new Dictionary<string, object>()
                    {
                        {"Text", text}
                    },
                    relationshipInstances = new List<Relation>()
                            {
                                new Relation()
                                {
                                    className = "_InstanceComments",
                                    schemaName = issue.Instance.schemaName,
                                    direction = "forward",
                                    relatedInstance = issue.InstanceMoniker
                                }
                            }
                };
        }

        public string Text
        {
            get
            {
                object oValue;
                _instance.properties.TryGetValue("Text", out oValue);
                return oValue as string;
            }
            set
            {
                _instance.properties["Text"] = value;
            }
        }

        public string Author
        {
            get
            {
                object oValue;
                _instance.properties.TryGetValue("Author", out oValue);
                return oValue as string;
            }
            set
            {
                _instance.properties["Author"] = value;
            }
        }

        /// <summary>
        /// Reads and writes the key "ModifiedDate". The setter stores the round-trip "o" format,
        /// which DateTime.Parse in the getter reads back; a missing or non-string value reads as
        /// DateTime.MinValue.
        /// </summary>
        public DateTime DateModified
        {
            get
            {
                object oValue;
                _instance.properties.TryGetValue("ModifiedDate", out oValue);
                string sDate = oValue as string;
                if (null != sDate)
                    return DateTime.Parse(sDate);
                return DateTime.MinValue;
            }
            set
            {
                _instance.properties["ModifiedDate"] = value.ToString("o");
            }
        }

    }
    /// <summary>
    /// Uses NewInstance with no relationship list and takes the schema name directly, so nothing
    /// here ties the note to an issue; IsWorkflowNote is stored as a boolean, not a string.
    /// </summary>
    public class WorkflowComment : Comment
    {
        public WorkflowComment(string stateFrom, string stateTo, string text, string schema)
        {
            _instance = new NewInstance()
            {
                className = "_Comment",
                changeState = "new",
                schemaName = schema,
                properties = new Dictionary<string, object>()
                    {
                        {"Text", text},
                        {"FromStateName", stateFrom},
                        {"ToStateName", stateTo},
                        {"IsWorkflowNote", true}
                    }
            };
        }
    }

}
