/*
 * Selects and deletes the environments of one datasource. Each call makes that datasource active
 * through a switch scoped by a using block, so the switch is disposed even when an exception is
 * thrown.
 */
using System;

namespace ProjectWise
{
    public class Environments
    {
        private readonly Datasource ds;

        internal Environments(Datasource datasource)
        {
            ds = datasource;
        }

        public Environment.Properties Select(Int32 envId)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                return new Environment.Properties(new Environment.Buffer(envId), 0);
            }
        }

        public Environment.Properties[] SelectAvailable(ProjectId project)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                // A null project passes -1 as the project id to the native selection.
                Int32 projId = project != null ? project.GetLocalId(ds) : -1;
                Int32 envCount = Module1.aaApi_SelectEnvsForProject(0, projId);

                // A count of -1 signals failure; a count of 0 yields an empty array.
                if (-1 == envCount)
                    throw new PwException();

                Environment.Properties[] buffers = new Environment.Properties[envCount];
                // Each entry is copied while the datasource is still active.
                for (Int32 i = 0; i < envCount; ++i)
                    buffers[i] = new Environment.Properties(new Environment.StaticBuffer(i));

                return buffers;
            }
        }

        public void Delete(Int32 envId)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                // A nonzero result means success; zero raises PwException.
                if (Module1.aaApi_DeleteEnv(envId) != 0)
                    return;
                throw new PwException();
            }
        }
    }
} // namespace ProjectWise;
