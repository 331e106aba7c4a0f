/*
 * Tests the issue client against the local forms service: loading a project, keeping a form
 * definition's accented label, creating, reading and deleting an issue, and logging failures. The
 * class fixture shares one service and host across the class's tests, since the client's setup is
 * static. Each test's constructor clears the service's failure flags, so one test's setting does
 * not carry into the next.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Windows;
using IssuesProvider.IrsModel;
using Xunit;

namespace IssuesProvider.Tests
{
    // The host's part: token, log and message box.
    class HostServices : IClientServices
    {
        public List<string> Log { get; } = new List<string>();
        // the project loads in the background and goes on logging while a test reads the log
        public string[] Logged { get { lock (Log) return Log.ToArray(); } }
        public IntPtr MainWindow => IntPtr.Zero;
        public string CurrentUserName => "ann";
        public string CurrentUserDisplay => "Ann Lee";
        public event EventHandler<SignInStatusChangedEventArgs> SignInStatusChanged { add { } remove { } }
        /// <summary>
        /// The party is built into the token, so the Authorization assertion below shows which
        /// party the client asked for.
        /// </summary>
        public string GetToken(string party) => "token-for " + party;
        public void LogMessage(string message, LogSeverity severity = LogSeverity.Info, bool userVisible = false, Exception ex = null)
        {
            lock (Log) Log.Add(severity + ": " + message);
        }
        public MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn, MessageBoxImage image) => MessageBoxResult.OK;
    }

    // One local service for all tests: the client keeps its service address and token in static state.
    public class IrsFixture : IDisposable
    {
        internal readonly FormsService Service = new FormsService();
        internal readonly HostServices Host = new HostServices();

        public IrsFixture()
        {
            // Set before Initialise so the client is set up against the local service.
            Environment.SetEnvironmentVariable("IRS_BUDDI_URL", Service.BaseUrl);
            IrsClient.Initialise(null, Host);
        }

        public void Dispose() { Service.Dispose(); }
    }

    public class IrsClientTests : IClassFixture<IrsFixture>
    {
        readonly FormsService _service;
        readonly HostServices _host;

        public IrsClientTests(IrsFixture fixture)
        {
            _service = fixture.Service;
            _host = fixture.Host;
            _service.FailIssueListing = _service.RefuseCreate = false;
        }

        static IrsProject LoadProject()
        {
            var project = new IrsProject("proj1");
            // Form definitions, workflows and issues are requested in this order before the
            // project is read.
            project.RequestFormDefinitions(false);
            project.RequestWorkflows(false);
            project.RequestIssues(false);
            return project;
        }

        [Fact]
        public void ProjectLoadsFormsWorkflowsIssuesAndUsers()
        {
            var project = LoadProject();

            Assert.False(project.FailedToLoad);
            var cls = Assert.Single(project.GetIssueClasses());
            Assert.Equal("CivilIssue", cls.ClassName);
            Assert.Equal("Civil issues", cls.DisplayName);
            Assert.Equal("form-1", Assert.Single(project.GetFormDefinitionByClass(cls)).FormId);
            Assert.Equal(new[] { "Open" }, project.GetWorkflowByClass(cls).StartStates);
            var issue = Assert.Single(project.AllIssues(cls));
            Assert.Equal("Leak in shaft", issue.Subject);
            Assert.Equal("Tower.rvt", issue.ModelName);
            Assert.Same(project, issue.Project);
            Assert.Equal("ann@example.com", Assert.Single(project.Users).Email);
            // Every recorded repository request must carry "Token " followed by the token for the
            // discovered service address.
            Assert.All(_service.Authorizations, a => Assert.Equal("Token token-for " + _service.BaseUrl + "/ws", a));
        }

        [Fact]
        public void FormDefinitionKeepsItsAccentedLabel()
        {
            var project = LoadProject();
            var form = project.GetFormDefinitionByClass(project.GetIssueClasses().Single()).Single();

            // The JSON definition is read back as XML under a root element, and the UTF-8 reply
            // keeps the accented character.
            Assert.Equal("Fissure du b\u00e9ton", form.DefinitionXml.SelectSingleNode("/root/Form/Label").InnerText);
        }

        [Fact]
        public void IssueIsCreatedReadAndDeleted()
        {
            var project = LoadProject();
            var cls = project.GetIssueClasses().Single();
            var form = project.GetFormDefinitionByClass(cls).Single();

            // The created issue is deleted at the end, so the shared service again holds only the
            // seed issue and the single-issue assertions elsewhere hold in any test order.
            var created = project.CreateIssue(cls.ClassName, form, "Crack in slab", "Tower.rvt");
            Assert.NotNull(created);
            Assert.True(_service.HasIssue("Crack in slab"));

            var got = IrsClient.GetIssue(created);
            Assert.Equal(HttpStatusCode.OK, got.StatusCode);
            Assert.Equal("Crack in slab", got.Instances.Single().properties["_Subject"]);
            // The server stores posted properties as sent, so this classification came from the
            // client's create request.
            Assert.Equal("Civil", got.Instances.Single().properties["_Classification"]);

            Assert.True(project.DeleteIssue(created));
            Assert.False(_service.HasIssue("Crack in slab"));
            // Reload fails because the service now answers 404 for the deleted id.
            Assert.False(created.Reload());
        }

        [Fact]
        public void FailuresAreLoggedAndGiveNoIssue()
        {
            _service.FailIssueListing = true;
            var project = LoadProject();
            var cls = project.GetIssueClasses().Single();
            // A 500 from the listing makes AllIssues null and logs an error rather than throwing.
            Assert.Null(project.AllIssues(cls));
            Assert.Contains("Error: Failed to load issues for category!", _host.Logged);

            _service.RefuseCreate = true;
            var form = project.GetFormDefinitionByClass(cls).Single();
            // With RefuseCreate set the service answers 400, so the create returns null and the
            // server's errorMessage is logged.
            Assert.Null(project.CreateIssue(new Issue(cls.ClassName, form, "", "Tower.rvt", project)));
            Assert.Contains("Error: Failed to create issue: Subject is required", _host.Logged);
        }
    }
}
