using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Linq;
using System.Net;


namespace IssuesProvider.IrsModel
{

	public class IrsProject
	{
		readonly string _id;
        Task<Dictionary<IssueClass, List<Issue>>> _getAllIssues;
		Task<Dictionary<IssueClass, Dictionary<string, FormDefinition>>> _getFormDefinitions;
		Task<List<ProjectMember>> _getUsers;
        Task<Dictionary<IssueClass, Workflow>> _getWorkflows;

        public List<IssueClass> IssueClasses { set; get; }
        public bool FailedToLoad { private set; get; }

        public IrsProject(string id)
		{
			_id = id;
			RequestFormDefinitions();
			RequestWorkflows();
			RequestIssues();
            RequestUsers();
		}

		/// <summary>
		/// Runs the http request for all form definitions in the current project.
		/// This sets an internal task object. Kick off the Async tasks to start the http requests.
		/// once these have completed, the data can be retrieved.
		/// </summary>
		public void RequestFormDefinitions(bool asyncTask=true)
		{
            _getFormDefinitions = Task.Factory.StartNew(() =>
            {
                Dictionary<IssueClass, Dictionary<string, FormDefinition>> formDefs = new Dictionary<IssueClass, Dictionary<string, FormDefinition>>();
                try
                {
                    var FormDefinitionResponse = IrsClient.GetApprovedFormsDefinitionsForProject(this);
                    foreach (var fd in FormDefinitionResponse.Instances.Select(i => i.FormDefinition))
                        
                    {
                        // Get the key, which is a unique IssueClass
                        IssueClass k = new IssueClass() { ClassName = fd.ClassName, Classification = fd.Classification, DisplayName = fd.ClassDisplayLabel };
                        Dictionary<string, FormDefinition> defsInThisClass;
                        // If the IssueClass object hasn't been seen before as a DictionaryKey, we need to add it to the dictionary to start storing FormDefinitions
                        if (!formDefs.TryGetValue(k, out defsInThisClass))
                        {
                            defsInThisClass = new Dictionary<string, FormDefinition>();
                            formDefs.Add(k, defsInThisClass);
                        }
                        // Now atempt to add the new FormDef. If is already exists, we would like it to overwrite the previous one.
                        defsInThisClass[fd.FormId] = fd;
                    }
                }
                catch
                {
                    FailedToLoad = true;
                }

                return formDefs;
            });
            if (!asyncTask) Task.WaitAll(_getFormDefinitions);
		}


		public Instance RequestFormDefinitionInst(string formId)
		{
			try
			{
				var FormDefinitionResponse = IrsClient.GetFormDefinition(this, formId);
				if (FormDefinitionResponse.StatusCode != HttpStatusCode.OK || FormDefinitionResponse.Instances.Count() > 1) return null;
				return FormDefinitionResponse.Instances.FirstOrDefault(i => i.FormDefinition.FormId == formId);
			}
			catch
			{
				FailedToLoad = true;
			}
			return null;
		}


		/// <summary>
		/// Returns the ID of this project
		/// </summary>
		public string ID { get { return _id; } }

        /// <summary>
        /// Returns all of the issues for one issue class
        /// </summary>
        public IEnumerable<Issue> AllIssues(IssueClass issueClass)
        {
            try
            {
                return _getAllIssues.Result[issueClass];
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Runs the http request for all of the issues in the current project.
        /// This sets an internal task object. Kick off the Async tasks to start the http requests.
        /// once these have completed, the data can be retrieved.
        /// </summary>
        public void RequestIssues(bool asyncTask = true)
        {
            _getAllIssues = Task.Factory.StartNew(() =>
            {
                try
                {
                    List<IssueClass> classList = GetIssueClasses();
                    Dictionary<IssueClass, Task<IsrResponse>> taskDict = new Dictionary<IssueClass, Task<IsrResponse>>();
                    foreach (var cls in classList)
                    {
                        taskDict.Add(cls, Task.Factory.StartNew(() => IrsClient.GetIssuesByProject(this, cls)));
                    }
                    Task.WaitAll(taskDict.Values.ToArray());

                    Dictionary<IssueClass, List<Issue>> dict = new Dictionary<IssueClass, List<Issue>>();

                    foreach (var task in taskDict)
                    {
                        // Alert the user if we failed to load this category
                        if (task.Value.Result.StatusCode != HttpStatusCode.OK)
                        {
                            try
                            {
                                ProviderUtils._sessionProvider.LogMessage(string.Format(LocalizedStrings.FailedToLoadIssuesForCategory_, task.Key.DisplayName), LogSeverity.Error, true);
                            }
                            catch { }
                            continue;
                        }
                        // Stick the list into a dictionary with IssueClass as a key
                        dict.Add(task.Key, task.Value.Result.InstancesWithRelatedInstance.Where(inst => inst.IsIssue(task.Key.ClassName)).Select(inst => inst.AsIssue(this)).ToList());
                    }

                    return dict;
                }
                catch
                {
                    FailedToLoad = true;
                }
                return null;
            });
            if (!asyncTask) Task.WaitAll(_getAllIssues);
        }

        private void RequestUsers()
        {
            _getUsers = Task.Factory.StartNew(() => IrsClient.GetUsersByProject(this).Instances.Select(i => i.ProjectMember).ToList());
        }

        public void RequestWorkflows(bool asyncTask = true)
        {
            _getWorkflows = Task.Factory.StartNew(() =>
            {
                try
                {
                    List<IssueClass> classList = GetIssueClasses();

                    Dictionary<IssueClass, Task<IsrResponse>> taskDict = new Dictionary<IssueClass, Task<IsrResponse>>();
                    foreach (var cls in classList)
                    {
                        taskDict.Add(cls, Task.Factory.StartNew(() => IrsClient.GetIssueWorkflow(this, cls)));
                    }
                    Task.WaitAll(taskDict.Values.ToArray());
                    Dictionary<IssueClass, Workflow> dict = new Dictionary<IssueClass, Workflow>();
                    foreach (var task in taskDict)
                    {
                        if (task.Value.Result.StatusCode != HttpStatusCode.OK)
                        {
                            try
                            {
                                ProviderUtils._sessionProvider.LogMessage("Failed to load workflow for category " + task.Key.DisplayName, LogSeverity.Error, true);
                            }
                            catch { }
                            continue;
                        }
                        if (task.Value.Result.Instances.Any() && task.Value.Result.Instances.instances[0].IsWorkflowDefinition)
                        {
                            dict.Add(task.Key, task.Value.Result.Instances.instances[0].Workflow);
                        }
                    }
                    return dict;
                }
                catch
                {
                    return null;
                }
            });
            if (!asyncTask) Task.WaitAll(_getWorkflows);
        }

        public List<IssueClass> GetIssueClasses()
        {
            if (_getFormDefinitions.Status == TaskStatus.Running)
                Task.WaitAll(_getFormDefinitions);
            return _getFormDefinitions.Result.Keys.ToList();
        }
        /// <summary>
        /// Retrieves the workflow for the given issue class
        /// </summary>
        public Workflow GetWorkflowByClass(IssueClass issClass)
        {
            if (null == issClass) return null;
            Workflow response;
            if (_getWorkflows.Result != null && _getWorkflows.Result.TryGetValue(issClass, out response))
                return response;
            return null;
        }

        public List<FormDefinition> GetFormDefinitionByClass(IssueClass issueClass)
        {
            if (null == issueClass) return null;
            Dictionary<string, FormDefinition> tempFormDefsDict;
            if (_getFormDefinitions.Result.TryGetValue(issueClass, out tempFormDefsDict)) return tempFormDefsDict.Values.ToList();
            return null;
        }
        /// <summary>
        /// Returns all members of this project
        /// </summary>
        public List<ProjectMember> Users
        {
            get
            {
                return _getUsers.Result;
            }
        }

        public Issue CreateIssue(Issue newIssue)
        {
            newIssue.PreparePropValuesToSaveRequest(true); // Consolidate any multiresult collections back into single value items
            IsrResponse httpResponse = IrsClient.CreateIssue(newIssue);
            if (httpResponse.StatusCode != HttpStatusCode.Created)
            {
                try { ProviderUtils._sessionProvider.LogMessage("Failed to create issue: " + httpResponse.AsError.errorMessage, LogSeverity.Error, false); }
                catch (Exception ex) { ex.ToString(); }
                return null;
            }

            var newInstance = httpResponse.ChangedInstance.instanceAfterChange;
            return newInstance.IsIssue(newIssue.Instance.className) ? newInstance.AsIssue(this) : null;
        }

        public Issue CreateIssue(string className, FormDefinition formDef, string subject, string model)
        {
            Issue newIssue = new Issue(className, formDef, subject, model, this);

            IsrResponse httpResponse = IrsClient.CreateIssue(newIssue);
            if (httpResponse.StatusCode != HttpStatusCode.Created) return null;
            var newInstance = httpResponse.ChangedInstance.instanceAfterChange;
            return newInstance.IsIssue(className) ? newInstance.AsIssue(this) : null;
        }

        /// <summary>
        /// Deletes the issue from the ISR server
        /// </summary>
        /// <param name="issue">The issue to be deleted. It will be identified by its revision number and objectid</param>
        public bool DeleteIssue(Issue issue)
        {
            IsrResponse httpResponse = IrsClient.DeleteIssue(issue);
            return httpResponse.StatusCode == HttpStatusCode.OK;
        }
    }
}
