/*
 * Runs the monitor's program entry point on its own thread with two data source names and waits
 * for its window. It then drives the window's data source list to check the jobs listed for each
 * source. Finally it closes the window and checks that the program's static form, session map and
 * application thread are released. Every control read or write goes through Invoke so it runs on
 * the window's own thread, and private members are reached by reflection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using rendsvcmon;
using Xunit;

namespace DmsClientHost.Tests
{
    // The rendition job monitor (072) as the DMS client example host runs it without a command: two sessions on the
    // rendsvccli2 stand-in; under Xvfb.
    [Collection("data source")]
    public class RenditionJobMonitorTests
    {
        /// <summary>
        /// Reads a private field by name. The Static flag lets a null target reach static fields
        /// such as s_form and s_sessions.
        /// </summary>
        static T Field<T>(object form, string name) => (T)typeof(RendsvcJobMonitorForm).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static).GetValue(form);

        // the jobs the monitor lists once its data source list selects the data source
        static string[] Listed(Form form, object datasource)
        {
            form.Invoke((MethodInvoker)(() => Field<ComboBox>(form, "DataSourceComboBox").SelectedItem = datasource));
            // Polls up to 600 times at 50 ms, about 30 seconds. A snapshot counts only when it has
            // rows and column 3 of every row names the chosen data source, so rows left from the
            // previous selection are not taken. Column 1 of each row is then returned.
            for (int i = 0; i < 600; i++)
            {
                var rows = (string[][])form.Invoke((Func<string[][]>)(() => Field<ListView>(form, "ActiveJobsListView").Items.Cast<ListViewItem>()
                    .Select(item => item.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray()).ToArray()));
                if (rows.Length > 0 && rows.All(r => r[3] == datasource.ToString()))
                    return rows.Select(r => r[1]).ToArray();
                Thread.Sleep(50);
            }
            throw new TimeoutException("The monitor did not list the jobs of " + datasource);
        }

        [Fact]
        public void BothSessionsJobsAreListedAndClosingTheWindowLogsOutOfBothAndStopsTheMonitor()
        {
            var host = new Thread(() => typeof(DeliverablesConnector).Assembly.EntryPoint.Invoke(null, new object[] { new[] { "plant", "roads" } }));
            host.Start();
            // the title tells the service's status once the first query has listed the jobs
            Form form = null;
            // Up to 1200 polls of 50 ms, about a minute. IsHandleCreated is tested first because
            // Invoke needs the window's handle.
            for (int i = 0; i < 1200 && form == null; i++)
            {
                Thread.Sleep(50);
                form = Field<Form>(null, "s_form");
                if (form != null && !(form.IsHandleCreated && ((string)form.Invoke((Func<string>)(() => form.Text))).Contains("Service running")))
                    form = null;
            }
            Assert.NotNull(form);
            var datasources = ((IEnumerable)form.Invoke((Func<object>)(() => Field<ComboBox>(form, "DataSourceComboBox").Items.Cast<object>().ToArray()))).Cast<object>().ToArray();

            try
            {
                var listed = datasources.ToDictionary(d => d.ToString(), d => Listed(form, d));
                Assert.Equal(new[] { "Drawings to PDF", "Specifications to PDF" }, listed["plant"]);
                Assert.Equal(new[] { "Models to images" }, listed["roads"]);
            }
            finally
            {
                // Closing in finally lets the host thread end even when an assertion fails, so the
                // Join below does not wait out its full 30 seconds.
                form.Invoke((MethodInvoker)form.Close);
            }
            Assert.True(host.Join(30000));
            // After the window closes, the static session map must be empty, the form reference
            // cleared and the application thread finished.
            Assert.Empty(Field<IDictionary>(null, "s_sessions").Keys.Cast<object>());
            Assert.Null(Field<Form>(null, "s_form"));
            Assert.False(Field<Thread>(null, "s_appThread").IsAlive);
        }
    }
}
