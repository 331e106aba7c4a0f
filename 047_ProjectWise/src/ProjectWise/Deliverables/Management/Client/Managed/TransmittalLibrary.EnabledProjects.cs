/*
 * Returns the ProjectWise project GUIDs for every enabled owned project. GetEnabledProjects
 * gathers the enabled projects' connect keys and hands them to GetPwGuids, which looks the keys up
 * in the active datasource's project property table in batches.
 */
using SQL;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BtsAudit;
using BTSTypes;
using BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Runs one query per batch of up to 100 keys. For example, 250 keys give three queries
        /// (100, 100 and 50 keys), and the GUIDs are appended in the order the rows come back.
        /// </summary>
        private ICollection<Guid> GetPwGuids(Datasource ds, ICollection<string> bcProjects)
        {
            var count = bcProjects.Count;
            if (count == 0)
            {
                return new Guid[0];
            }

            // Each key is placed between single quotes in the SQL text, so any key that contains a
            // quote is rejected before any query runs.
            if (bcProjects.Any(x => x.Contains('\'')))
            {
                throw new ArgumentException("invalid bcProjects");
            }

            var result = new List<Guid>();
            const int maxInClauseCount = 100;

            for (var start = 0; start < count; start += maxInClauseCount)
            {
                var inClause = String.Join(",",
                    bcProjects.Skip(start).Take(maxInClauseCount).Select(x => $"'{x}'"));

                var query = String.Format(CultureInfo.InvariantCulture,
                    @"select o_projguid
                                                            from dms_projprop
                                                            where o_stringval in ({1}) and o_classguid = '{0}' and o_propid = 4",
                    BC_PROJECT_CLASS_GUID, inClause);

                var results = ds.SQL.Select(query);

                // The first column is parsed as a Guid, and a value that is not in Guid format
                // throws.
                result.AddRange(results.Select(row => Guid.Parse((string) row.Values[0].Data)));
            }

            return result;
        }

        public ICollection<Guid> GetEnabledProjects(ILogContext logScope)
        {
            var pw = GetActiveProjectWiseDatasource();

            logScope.Log("Client.Operations.GetAllOwnedProjects");
            var bcProjects = m_wsgClient.Operations.GetAllOwnedProjects()
                .Where(x => x.IsEnabled)
                .Select(x => x.BentleyConnectKey).ToList();

            return GetPwGuids(pw, bcProjects);
        }
    }
}
