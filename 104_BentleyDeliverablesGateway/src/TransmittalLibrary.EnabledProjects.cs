/*
 * Finds the ProjectWise project GUIDs of the enabled projects this account owns.
 * GetEnabledProjects asks the WSG client for the owned projects and keeps the Bentley Connect keys
 * of the enabled ones. It passes those keys to GetPwGuids, which looks up matching rows in the
 * datasource's project property table in batches of up to 100 keys per SQL query.
 */
using BTSTypes;
using static BTSTypes.Operations;
using ProjectWise;
using ProjectWise.User;
using ProjectWise.Document;
using System;
using System.Collections.Generic;
using Bentley.Deliverables.Common;
using System.IO.Compression;
using System.CodeDom.Compiler;
using System.Net.Http;
using System.Web;
using Newtonsoft.Json;
using WSGSharp;
using System.Linq;
using BRIRIBEX.Model.Enum;
using System.Xml.Serialization;
using Bentley.Bts.Utilities;
using ArgumentException = System.ArgumentException;
using System.Security.Cryptography;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Gets the PW Project Guids for a collection of Bentley Connect Project Keys.
        /// </summary>
        /// <param name="ds">PW Datasource.</param>
        /// <param name="bcProjects">Collection of Bentley Connect Project Keys.</param>
        private ICollection<Guid> GetPwGuids(Datasource ds, ICollection<string> bcProjects)
        {
            int cnt = bcProjects.Count;
            // An empty key collection returns an empty array without querying the datasource.
            if (cnt == 0)
                return Array.Empty<Guid>();

            // Each key is wrapped in single quotes inside the SQL text, so a key that contains a
            // quote is rejected before any query runs.
            if (bcProjects.Any((x) => x.Contains('\'')))
                throw new ArgumentException("invalid bcProjects");

            var ret = new List<Guid>();
            // Batches of 100 keys: for 250 keys, i takes the values 0, 100 and 200, giving batches
            // of 100, 100 and 50.
            for (int i = 0; i < cnt; i += 100)
            {
                string bcProjectsJoined = string.Join(",", bcProjects.Skip(i).Take(100).Select((x) => $"'{x}'"));
                var results = ds.SQL.Select($@"select o_projguid
                                                            from dms_projprop
                                                            where o_stringval in ({bcProjectsJoined}) and o_classguid = '{BC_PROJECT_CLASS_GUID}' and o_propid = 4");
                // The first column of each row is parsed as a GUID, and the results of all batches
                // are added to one list.
                ret.AddRange(results.Select((row) => Guid.Parse(row.Values[0].Data)));
            }

            return ret;
        }

        public ICollection<Guid> GetEnabledProjects(ILogContext logScope)
        {
            Datasource ds = GetActiveProjectWiseDatasource();
            logScope.Log("Client.Operations.GetAllOwnedProjects");
            // Only the enabled projects' keys are passed on; the ToList call runs the query once,
            // before the count is read in GetPwGuids.
            var owned = m_wsgClient.Operations.GetAllOwnedProjects(null).Where((x) => x.IsEnabled).Select((x) => x.BentleyConnectKey).ToList();
            return GetPwGuids(ds, owned);
        }
    }
}
