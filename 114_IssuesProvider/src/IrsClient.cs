/*
 * Sends every IRS repository call through ProviderUtils, building the repository name from the
 * project ID and a relative URL from a class name, an instance ID or a filter. Initialise must run
 * first: it sets up ProviderUtils, stores one client services object as both message and session
 * provider, and sets the process-wide TLS protocols. Each public method opens a ScopesLogger for
 * the length of one request and returns the IsrResponse unchanged. Issues, comments and
 * attachments are addressed under /DynamicSchema; forms, workflows, members, lists and files use
 * their own paths.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization.Json;
using System.Web;
using System.Web.Script.Serialization;

namespace IssuesProvider
{
    //A class that provides access to all available IRS features.
    public class IrsClient
    {
        /// <summary>
        /// Format for the repository name, with the project ID filling {0}; project ID 42 gives the
        /// fixed prefix followed by 42.
        /// </summary>
        private const string FORMS_REPOSITORY = "Bentley.Forms--{0}";
        /// <summary>
        /// These fields are static, so one pair of providers serves the whole process, and a second
        /// Initialise call replaces them.
        /// </summary>
        static IMessageProvider _msgProvider;
        static ISessionProvider _sessionProvider;

        // This method must be called to initialize the providers prior
        // to use of the IrsClient. 
        public static void Initialise(int? buddyCode, IClientServices clientServices)
        {
            // Runs before the properties are set, so ProviderUtils is ready before anything here
            // reads the providers.
            ProviderUtils.Initialise(buddyCode, clientServices);
            // clientServices must implement both IMessageProvider and ISessionProvider, because
            // the same object is stored as each.
            MsgProvider = clientServices;
            SessionProvider = clientServices;
            // Sets the allowed protocols to TLS 1.0, 1.1 and 1.2 for every later
            // ServicePointManager connection in the process, not only the IRS ones.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls |
                                                   SecurityProtocolType.Tls11 |
                                                   SecurityProtocolType.Tls12;
        }

        //Provider for Message logging
        public static IMessageProvider MsgProvider
        {
            get { return _msgProvider; }
            private set { _msgProvider = value; }
        }

        //Provider for user session information.
        public static ISessionProvider SessionProvider
        {
            get { return _sessionProvider; }
            private set { _sessionProvider = value; }
        }

        /// <summary>
        /// Logs through the session provider held by ProviderUtils, cast to IMessageProvider, and
        /// not through MsgProvider. If that provider is null, the message is dropped without error;
        /// if it does not implement IMessageProvider, the cast throws InvalidCastException.
        /// </summary>
        public static void LogMessage(string message, LogSeverity severity, bool userVisible, Exception ex)
        {
            //Pass off to the native side.
            if (null != ProviderUtils._sessionProvider)
            {
                ((IMessageProvider)ProviderUtils._sessionProvider).LogMessage(message, severity, userVisible, ex);
            }
        }

        //Retrieves the issue Form Definitions for the specified project
        public static IsrResponse GetApprovedFormsDefinitionsForProject(IssuesProvider.IrsModel.IrsProject project)
        {
            // The using block disposes the logger only after SendRequest has returned, so the
            // scope covers the whole request; every method below follows this pattern.
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Filters on Discipline 'Issue', with the + signs standing for spaces in the
                // query, and asks for the definitions in JSON.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, project.ID),
                      "GET",
                      "/Forms_EC_Mapping/FormDefinition?$filter=Discipline+eq+'Issue'&definitionFormat=json"

                );
            }
        }

        // Retrieves a single Form Definition for the specified project
        public static IsrResponse GetFormDefinition(IssuesProvider.IrsModel.IrsProject project, string formId)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // formId is inserted as-is between single quotes, so formId F1 gives the filter
                // FormId+eq+'F1'.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, project.ID),
                      "GET",
                      "/Forms_EC_Mapping/FormDefinition?$filter=FormId+eq+'"+ formId + "'&definitionFormat=json"

                );
            }
        }

        //This method creates a new Issue in IRS.
        public static IsrResponse CreateIssue(IssuesProvider.IrsModel.Issue issue)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Posts the issue's AsJson output to the class collection, e.g.
                // /DynamicSchema/CivilIssue.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, issue.Project.ID),
                      "POST",
                      string.Format("/DynamicSchema/{0}", issue.Instance.className),
                      issue.AsJson());
            }
        }

        //This method deletes an existing Issue in IRS.
        public static IsrResponse DeleteIssue(IssuesProvider.IrsModel.Issue issue)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Needs both className and instanceId on the issue's instance; class CivilIssue
                // with ID 7 gives the path /DynamicSchema/CivilIssue/7.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, issue.Project.ID),
                      "DELETE",
                      string.Format("/DynamicSchema/{0}/{1}", issue.Instance.className, issue.Instance.instanceId));
            }
        }

        public static IsrResponse GetIssue(IssuesProvider.IrsModel.Issue issue)
        {
            using(ScopesLogger logger = new ScopesLogger())
            {
                return ProviderUtils.SendRequest(
                     string.Format(FORMS_REPOSITORY, issue.Project.ID),
                     "GET",
                     string.Format("/DynamicSchema/{0}/{1}", issue.Instance.className, issue.Instance.instanceId));
            }
        }

        public static IsrResponse GetIssuesByProject(IssuesProvider.IrsModel.IrsProject project, IssuesProvider.IrsModel.IssueClass issueClass)
        {
            //Expand all the form instances related to each issue
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Selects each issue's own fields plus its related Forms_EC_Mapping.Form
                // instances, limited to _Discipline 'Issue'; ClassName CivilIssue gives
                // /DynamicSchema/CivilIssue?$select=... as the path.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, project.ID),
                      "GET",
                      string.Format("/DynamicSchema/{0}?$select=*,Forms_EC_Mapping.Form.*&$filter=_Discipline+eq+'Issue'", issueClass.ClassName)
                );
            }
        }

        // Returns Workflow Document For IssueClass
        public static IsrResponse GetIssueWorkflow(IssuesProvider.IrsModel.IrsProject project, IssuesProvider.IrsModel.IssueClass issueClass)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // The quotes are already written as %27, and the classification goes through
                // HttpUtility.UrlPathEncode, so a classification of Civil Issue reaches the filter
                // as Civil%20Issue.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, project.ID),
                      "GET",
                      string.Format("/Workflow/WorkflowDefinition?$filter=Classification+eq+%27{0}%27+and+Discipline+eq+%27Issue%27", HttpUtility.UrlPathEncode(issueClass.Classification))                      
                );
            }
        }

        public static IsrResponse UpdateIssue(IssuesProvider.IrsModel.Issue issue)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Unlike CreateIssue, this posts to the instance's own URL rather than the class
                // collection, and it goes through SendRequestWithString.
                return ProviderUtils.SendRequestWithString(string.Format(FORMS_REPOSITORY, issue.Project.ID), "POST",
                    string.Format("/DynamicSchema/{0}/{1}", issue.Instance.className, issue.Instance.instanceId), issue.AsJson());
            }
        }

        public static IsrResponse CreateComment(IssuesProvider.IrsModel.Issue issue, IssuesProvider.IrsModel.Comment comment)
        {
            using (new ScopesLogger())
            {
                // The issue is used only for its project ID; the comment's own JSON is posted to
                // the fixed _Comment class.
                return ProviderUtils.SendRequestWithString(
                    string.Format(FORMS_REPOSITORY, issue.Project.ID),
                    "POST",
                    "/DynamicSchema/_Comment",
                    comment.AsJson());
            }
        }

        public static IsrResponse GetCommentByIssue(IssuesProvider.IrsModel.Issue issue)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Reads the issue's own URL with $select=_Comment.* instead of querying the
                // _Comment class directly.
                return ProviderUtils.SendRequest(
                     string.Format(FORMS_REPOSITORY, issue.Project.ID),

                     "GET",
                    string.Format("/DynamicSchema/{0}/{1}?$select=_Comment.*", issue.Instance.className, issue.Instance.instanceId));	
                                                                
            }
        }

        public static IsrResponse DeleteComment(IssuesProvider.IrsModel.Issue issue, IssuesProvider.IrsModel.Comment comment)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // The issue only picks the repository; the comment is deleted by its own instance
                // ID under /DynamicSchema/_Comment.
                return ProviderUtils.SendRequest(
                      string.Format(FORMS_REPOSITORY, issue.Project.ID),
                      "DELETE",
                      "/DynamicSchema/_Comment/" + comment.Instance.instanceId
                );
            }
        }

        public static IsrResponse CreateAttachment(IssuesProvider.IrsModel.Issue issue, IssuesProvider.IrsModel.Attachment attacment)
        {
            using (new ScopesLogger())
            {
                // Posts only the attachment's instance JSON; the file content is sent separately
                // by UpdateAttachmentFile.
                return ProviderUtils.SendRequestWithString(
                    string.Format(FORMS_REPOSITORY, issue.Project.ID),
                    "POST",
                    "/DynamicSchema/Attachment",
                     attacment.AsJson());
            }
        }

        public static IsrResponse UpdateAttachmentFile(IssuesProvider.IrsModel.Issue issue, IssuesProvider.IrsModel.Attachment attachment, byte[] fileContent)
        {
            using (new ScopesLogger())
            {
                // The $file path needs attachment.Instance.instanceId, so the attachment instance
                // must have an ID before its bytes are sent; attachment.Name and the bytes go to
                // SendChunkedFileRequest.
                return ProviderUtils.SendChunkedFileRequest(
                    string.Format(FORMS_REPOSITORY, issue.Project.ID),
                    "POST",
                    string.Format("/DynamicSchema/Attachment/{0}/$file", attachment.Instance.instanceId),
                    attachment.Name,
                    fileContent);
            }
        }

        public static IsrResponse GetRenderer(IssuesProvider.IrsModel.IrsProject project)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Passes null, null and true to the extra SendRequest parameters, as
                // GetAttachmentFile and GetFile also do.
                return ProviderUtils.SendRequest(
                    string.Format(FORMS_REPOSITORY, project.ID),
                      "GET",
                      "/Connect/Renderer/1/$file",
                       null,
                       null,
                      true);
            }
        }

        public static IsrResponse GetAttachmentFile(IssuesProvider.IrsModel.Issue issue, IssuesProvider.IrsModel.Attachment attachment, bool asImage = true)
        {
         using (ScopesLogger logger = new ScopesLogger())
         {
             // asImage defaults to true and is passed on to SendRequest unchanged.
             return ProviderUtils.SendRequest(
                 string.Format(FORMS_REPOSITORY, issue.Project.ID),
                   "GET",
                   string.Format("/DynamicSchema/Attachment/{0}/$file?", attachment.Instance.instanceId),
                    null,
                    null,
                   true,
                   asImage );
         }
        }

        public static IsrResponse GetAttachmentByIssue(IssuesProvider.IrsModel.Issue issue)
        {
            using (ScopesLogger logger = new ScopesLogger()){

                // Queries the Attachment class for entries whose link through the issue's class
                // matches the issue ID; class CivilIssue with ID 7 gives
                // $filter=CivilIssue.$id+eq+'7'.
                return ProviderUtils.SendRequest(
                    string.Format(FORMS_REPOSITORY, issue.Project.ID),
                     "GET",
                     string.Format(@"/DynamicSchema/Attachment?$filter={0}.$id+eq+'{1}'", 
                            issue.Instance.className, 
                            issue.Instance.instanceId));
                               
            }
        }

        //Deletes the specified attachment.
        public static IsrResponse DeleteAttachment(IssuesProvider.IrsModel.Issue issue, IssuesProvider.IrsModel.Attachment attachment)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Deletes by the attachment's instance ID alone; the issue supplies only the
                // project ID.
                return ProviderUtils.SendRequest(string.Format(FORMS_REPOSITORY, issue.Project.ID), "DELETE",
                    string.Format("/DynamicSchema/Attachment/{0}", attachment.Instance.instanceId));
            }
        }

        //Returns the ordered audit trail for the specified issue.
        public static IsrResponse GetAuditTrail(IssuesProvider.IrsModel.Issue issue)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // Selects the issue's own fields plus its related AuditRecord instances in a
                // single request.
                return ProviderUtils.SendRequest(
                    string.Format(FORMS_REPOSITORY, issue.Project.ID),
                     "GET",
                    string.Format("/DynamicSchema/{0}/{1}?$select=*,AuditRecord.*", issue.Instance.className, issue.Instance.instanceId));
                               
            }
        }

        //Returns a list of users / groups in a project
        public static IsrResponse GetUsersByProject(IssuesProvider.IrsModel.IrsProject project)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // The /Connect/ProjectMember request is sent with no filter.
                return ProviderUtils.SendRequest(
                     string.Format(FORMS_REPOSITORY, project.ID),
                     "GET",
                    "/Connect/ProjectMember");
            }
        }

        public static IsrResponse GetListGroups(IssuesProvider.IrsModel.IrsProject project, string groupId)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // groupId is appended to the path as-is.
                return ProviderUtils.SendRequest(
                    string.Format(FORMS_REPOSITORY, project.ID),
                    "GET",
                    "/Lists/ListTree/" + groupId);
            }
        }

        public static IsrResponse GetFile(IssuesProvider.IrsModel.IrsProject project, string fileId)
        {
            using (ScopesLogger logger = new ScopesLogger())
            {
                // fileId is inserted as-is between /DynamicSchema/File/ and /$file.
                return ProviderUtils.SendRequest(
                    string.Format(FORMS_REPOSITORY, project.ID),
                    "GET",

                    "/DynamicSchema/File/" + fileId + "/$file",
                    null,
                    null,
                    true);
            }
        }
    }
}
