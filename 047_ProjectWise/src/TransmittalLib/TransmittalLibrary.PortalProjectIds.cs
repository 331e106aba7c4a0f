/*
 * Maps ProjectWise projects to a connected-project key stored as a string property in dms_projprop
 * (class BCProjectClassGuid, property id 4), and maps such keys back to local project numbers.
 * Public entry points build a Datasource from the active session and pass it to private helpers
 * that run SQL through ds.SQL.Select. When several local projects share one key, the primary one
 * is chosen through WsgClient from the remote project's PW_PROJ_ID attribute. That choice is
 * remembered in a dictionary the caller supplies, keyed by the key string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ProjectWise;
using TransmittalLib.Helpers;

#pragma warning disable 618

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Passes a Datasource built from the active session to the overload that takes one.
        /// </summary>
        public TransmittalTypes.PWProjectInfo GetPortalProjectInfo(int projectId, out System.Guid projectGuid)
        {
            return GetPortalProjectInfo(projectId, Datasource.CreateFromActive(), out projectGuid);
        }

        /// <summary>
        /// Returns null when the project has no key property and throws when more than one row
        /// matches.
        /// </summary>
        public string GetPortalProjectBCKey(int projectId)
        {
            var ds = Datasource.CreateFromActive();
            var pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            return GetBCProjectId(ds, pwProjectId);
        }

        private string GetBCProjectId(Datasource ds, ProjectId pwProjectId)
        {
            var result = ds.SQL.Select($@"select o_stringval
                                                    from dms_projprop
                                                    where o_projguid = '{pwProjectId.PersistentId}' and o_classguid = '{BCProjectClassGuid}' and o_propid = 4", null);

            // Several rows for one project are treated as an error rather than picking one.
            if (result.Length > 1)
            {
                throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.TransmittalLibrary_GetBCProjectId_Multiple_records_were_found);
            }

            if (result.Length <= 0)
            {
                return null;
            }

            // The single row's first column is o_stringval, cast to string.
            return (string)(object)result[0].Values[0].Data;
        }

        private IEnumerable<string> GetBCProjectsIds(Datasource ds, IEnumerable<Guid> pwProjectIds)
        {
            var returnValue = new List<string>();
            // The count is taken once, but the sequence is walked again by Skip/Take for each
            // chunk.
            var count = pwProjectIds.Count();

            if (count == 0)
            {
                return returnValue;
            }

            // Query the properties in chunks of 100
            for (var i = 0; i < count; i = i + 100)
            {
                var itemsString = string.Join(",", pwProjectIds.Skip(i).Take(100).Select(x => $"'{x}'"));
                var result = ds.SQL.Select($@"select o_stringval
                                                            from dms_projprop
                                                            where o_projguid in ({itemsString}) and o_classguid = '{BCProjectClassGuid}' and o_propid = 4", null);

                returnValue.AddRange(result.Select(row => (string)(object)row.Values[0].Data));
            }

            return returnValue;
        }

        private string GetExistingBCProjectId(Datasource ds, ProjectId pwProjectId)
        {
            string repositoryId = GetBCProjectId(ds, pwProjectId);

            // A missing key becomes an exception here instead of a null result.
            if (repositoryId == null)
            {
                throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.ErrorProjectNotFound);
            }

            return repositoryId;
        }

        private int GetIdByUri(Datasource ds, string repositoryId, Dictionary<string, int> cacheGuidToPrimaryId)
        {
            // Single quotes are doubled so the key can sit inside a SQL string literal.
            var escapedRepositoryId = repositoryId?.Replace("'", "''");
            var result = ds.SQL.Select($@"select p.o_projectno, p.o_projguid
                                                    from dms_proj p 
                                                    inner join dms_projprop pp on pp.o_projguid = p.o_projguid 
                                                    where pp.o_stringval = '{escapedRepositoryId}' and pp.o_classguid = '{BCProjectClassGuid}' and pp.o_propid = 4", null);

            // One matching row means one local project, so its o_projectno is returned directly.
            if (result.Length == 1)
            {
                return (int)(object)result[0].Values[0].Data;
            }

            if (result.Length > 1)
            {
                // Several rows are turned into a map from o_projguid to o_projectno, and the
                // primary project is chosen among them.
                return FindPrimaryProjectId
                    (
                        repositoryId,
                        result.Select(r => r.Values).ToDictionary(v => new Guid(((object)v[1].Data).ToString()), v => (int)(object)v[0].Data),
                        cacheGuidToPrimaryId
                    );
            }

            // project not found
            return -1;
        }

        private int FindPrimaryProjectId(string bcProjectId, IDictionary<Guid, int> associatedProjects, Dictionary<string, int> cacheGuidToPrimaryId)
        {
            // A cache hit skips the remote call. Only successful lookups are stored, so a key that
            // returns -1 is queried again next time.
            if (cacheGuidToPrimaryId.ContainsKey(bcProjectId))
            {
                return cacheGuidToPrimaryId[bcProjectId];
            }

            var lookupResultId = FindPrimaryProjectId(bcProjectId);

            // Guid.Empty from the remote lookup means the key was not found there.
            if (Guid.Empty == lookupResultId)
            {
                // project not found
                return -1;
            }

            // The fallback is whichever entry the dictionary enumerates first.
            if (!associatedProjects.ContainsKey(lookupResultId))
            {
                // associated projects does not have the id, use the first one
                lookupResultId = associatedProjects.First().Key;
            }

            cacheGuidToPrimaryId[bcProjectId] = associatedProjects[lookupResultId];

            return cacheGuidToPrimaryId[bcProjectId];
        }

        private Guid FindPrimaryProjectId(string bcProjectId)
        {
            // Fetches the remote project by key, keeping only attribute names and values, and
            // filtering on BentleyConnectKey equal to the key.
            BTSTypes.Project result = WsgClient.Projects.Get(
                bcProjectId,
                p => new
                {
                    Attributes = p.Attributes.Select(a => new
                    {
                        Name = a.Name,
                        Value = a.Value
                    })
                },
                x => x.BentleyConnectKey == bcProjectId,
                null);

            if (result == null)
            {
                return Guid.Empty;
            }

            // The PW_PROJ_ID attribute is read as a Guid, which the caller matches against local
            // project guids.
            return ProjectInfoTranslator.GetGuidProjectAttribute(result.Attributes, "PW_PROJ_ID");
        }
    }
}
