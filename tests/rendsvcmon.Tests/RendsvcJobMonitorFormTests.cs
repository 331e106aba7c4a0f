/*
 * Drives the job monitor form the way its host does. A test logs in a session, submits jobs
 * through aaRendsvc, starts the monitor and waits until its title reports the running service. It
 * then reads the list view rows, or calls the form's private menu handlers, on the form's UI
 * thread through Invoke. Private fields and handlers are reached by reflection. StopMonitor runs
 * in finally so each test leaves no monitor running for the next one.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using rendsvccli2;
using rendsvcmon;
using Xunit;

namespace rendsvcmon.Tests
{
    // The monitor as its host drives it (AddSession, Start, RemoveSession, Stop), on the rendsvccli2 stand-in; runs under Xvfb.
    public class RendsvcJobMonitorFormTests
    {
        private const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;

        /// <summary>
        /// Polls s_form up to 1200 times at 50 ms, about 60 seconds. The title is read through
        /// Invoke because the form runs on its own UI thread; if it never reports the running
        /// service, TimeoutException is thrown.
        /// </summary>
        private static Form StartMonitor(IntPtr session)
        {
            aaApi.SetCurrentSession(session);
            RendsvcJobMonitorForm.AddSession(session);
            RendsvcJobMonitorForm.Start();
            FieldInfo formField = typeof(RendsvcJobMonitorForm).GetField("s_form", BindingFlags.NonPublic | BindingFlags.Static);
            for (int i = 0; i < 1200; i++)
            {
                Form form = (Form)formField.GetValue(null);
                // The title tells the service's status once the first query has listed the jobs.
                if (form != null && form.IsHandleCreated && ((string)form.Invoke((Func<string>)(() => form.Text))).Contains("Service running"))
                    return form;
                Thread.Sleep(50);
            }
            throw new TimeoutException("The monitor did not list the jobs");
        }

        private static void StopMonitor(IntPtr session)
        {
            RendsvcJobMonitorForm.RemoveSession(session);
            RendsvcJobMonitorForm.Stop();
        }

        /// <summary>
        /// Reads a private instance field of the form, such as a control.
        /// </summary>
        private static T Get<T>(Form form, string field) => (T)form.GetType().GetField(field, Private).GetValue(form);

        /// <summary>
        /// Returns each row as its subitem texts, read on the form's thread.
        /// </summary>
        private static string[][] Rows(Form form) => (string[][])form.Invoke((Func<string[][]>)(() =>
            Get<ListView>(form, "ActiveJobsListView").Items.Cast<ListViewItem>()
                .Select(i => i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray()).ToArray()));

        /// <summary>
        /// Queries the service status and returns the job with that id, or null once the job is
        /// gone.
        /// </summary>
        private static aaRendsvc.JobData Job(int jobId)
        {
            aaRendsvc.ServerStatus status = default(aaRendsvc.ServerStatus);
            aaRendsvc.GetServerStatus(aaRendsvc.GetServerStatusFlag.aaSSFlag_SettingsJobs, ref status);
            return status.JobsData.FirstOrDefault(j => j.JobID == jobId);
        }

        // Runs a job action of the context menu on the focused row of the job, as its menu item's click does.
        private static void ClickJobAction(Form form, int jobId, string handler)
        {
            // The focused item is set first because the handler acts on the focused row; the
            // sender is passed as null.
            form.Invoke((MethodInvoker)(() =>
            {
                ListView listView = Get<ListView>(form, "ActiveJobsListView");
                listView.FocusedItem = listView.Items.Cast<ListViewItem>().First(i => i.SubItems[0].Text == jobId.ToString());
                form.GetType().GetMethod(handler, Private).Invoke(form, new object[] { null, EventArgs.Empty });
            }));
        }

        /// <summary>
        /// Stop shows a modal confirmation that blocks the form's thread. This separate thread
        /// polls the open forms for a visible RendsvcConfirmStopJobForm and sets its DialogResult
        /// through Invoke, which closes the dialog. It gives up after about 60 seconds.
        /// </summary>
        private static Thread AnswerConfirmation(DialogResult answer)
        {
            Thread thread = new Thread(() =>
            {
                for (int i = 0; i < 1200; i++)
                {
                    Form confirm = Application.OpenForms.Cast<Form>().OfType<RendsvcConfirmStopJobForm>().FirstOrDefault(f => f.Visible);
                    if (confirm != null)
                    {
                        confirm.Invoke((MethodInvoker)(() => confirm.DialogResult = answer));
                        return;
                    }
                    Thread.Sleep(50);
                }
            });
            thread.Start();
            return thread;
        }

        [Fact]
        public void JobList_IsBuiltFromTheServiceStatusOfTheSelectedDataSource()
        {
            // A job from another login's session must not appear in this session's list.
            aaApi.Login("other", aaApi.LoginAuthMode.aaAuthModeLogical);
            aaRendsvc.SubmitJob("Other data source", 1);
            IntPtr session = aaApi.Login("listing", aaApi.LoginAuthMode.aaAuthModeLogical);
            int running = aaRendsvc.SubmitJob("Drawings", 12);
            int paused = aaRendsvc.SubmitJob("Specifications", 5);
            aaRendsvc.PauseJob(aaRendsvc.PauseJobFlag.aaPSJFlag_None, paused);

            Form form = StartMonitor(session);
            try
            {
                string[][] rows = Rows(form);
                // Only the two jobs of the "listing" session are listed, in the order they were
                // submitted.
                Assert.Equal(new[] { running.ToString(), paused.ToString() }, rows.Select(r => r[0]).ToArray());
                Assert.Equal(new[] { "Drawings", "Processing", "listing", "user" }, rows[0].Skip(1).Take(4).ToArray());
                Assert.Equal("Paused", rows[1][2]);
                Assert.Equal(new[] { "5", "5", "0", "0" }, rows[1].Skip(7).ToArray());
            }
            finally
            {
                StopMonitor(session);
            }
        }

        [Fact]
        public void PauseResumeAndConfirmedStop_ChangeTheJob()
        {
            IntPtr session = aaApi.Login("actions", aaApi.LoginAuthMode.aaAuthModeLogical);
            int jobId = aaRendsvc.SubmitJob("Models", 3);
            Form form = StartMonitor(session);
            try
            {
                ClickJobAction(form, jobId, "PauseJob_Click");
                Assert.Equal(aaRendsvc.JobDataStatus.JobDataStatus_Paused, Job(jobId).JobStatus);

                ClickJobAction(form, jobId, "ResumeJob_Click");
                Assert.Equal(aaRendsvc.JobDataStatus.JobDataStatus_Processing, Job(jobId).JobStatus);

                // Cancel leaves the job in place, while OK removes it. Join makes sure the dialog
                // was answered before the job is checked.
                Thread answer = AnswerConfirmation(DialogResult.Cancel);
                ClickJobAction(form, jobId, "StopJob_Click");
                answer.Join();
                Assert.NotNull(Job(jobId));

                answer = AnswerConfirmation(DialogResult.OK);
                ClickJobAction(form, jobId, "StopJob_Click");
                answer.Join();
                Assert.Null(Job(jobId));
            }
            finally
            {
                StopMonitor(session);
            }
        }

        [Fact]
        public void Layout_SavedOnClose_IsReadBackOnTheNextStart()
        {
            IntPtr session = aaApi.Login("layout", aaApi.LoginAuthMode.aaAuthModeLogical);
            Form form = StartMonitor(session);
            form.Invoke((MethodInvoker)(() =>
            {
                form.Location = new Point(130, 110);
                form.Size = new Size(720, 330);
                Get<ColumnHeader>(form, "JobName").Width = 222;
            }));
            // Stopping closes the form, which stores its position, size and column width.
            StopMonitor(session);

            // The next start reads the registry anew.
            typeof(Config).GetField("s_ref", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
            form = StartMonitor(session);
            try
            {
                Assert.Equal(new Point(130, 110), (Point)form.Invoke((Func<Point>)(() => form.Location)));
                Assert.Equal(new Size(720, 330), (Size)form.Invoke((Func<Size>)(() => form.Size)));
                Assert.Equal(222, (int)form.Invoke((Func<int>)(() => Get<ColumnHeader>(form, "JobName").Width)));
            }
            finally
            {
                StopMonitor(session);
            }
        }
    }
}
