using ProjectWise;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Linq;
using BTSTypes;
using TransmittalLib.Helpers;
using WSGSharp;

namespace TransmittalLib
{
    /* Class used to house all the functions used to manage transmittals in projectwise */
    public partial class TransmittalLibrary
    {
        /* Returns true when this project has ever been enabled for transmittals in the past;
           false implies that it has never been enabled.
           isEnabled indicates whether this project is still enabled for transmittals */
        public bool WasTransmittalsEverEnabled(int projectId, out bool isEnabled, out bool isInternalParticipant)
        {
            isEnabled = false;
            isInternalParticipant = false;

            var ds = ProjectWise.Datasource.CreateFromActive();
            var pwp = ds.Projects.MakeFromLocalId(projectId);
            var bcProjectGuid = GetBCProjectId(ds, pwp);

            if (bcProjectGuid == null)
                return false;

            Guid _;
            if (!Guid.TryParse(bcProjectGuid, out _))
                return false;

            BTSTypes.Project project;

            try
            {
                project = WsgClient.Projects.Get(bcProjectGuid, x => new { x, x.Attributes }, x => x.BentleyConnectKey == bcProjectGuid);
            }
            catch (WSGSharp.Error e)
            {
                /* Could not resolve bcKey, because it does not exist on cloud anymore */
                if (e.Message.Contains("Connection for provided BcKey can not be resolved."))
                    return false;

                throw;
            }
            if (project == null)
                return false;

            if (project.IsEnabled == true) //project has transmittals enabled!
            {
                bool mismatch = false;
                var pwProjId = ProjectInfoTranslator.GetGuidProjectAttribute(project.Attributes, "PW_PROJ_ID");
                if (pwProjId != Guid.Empty && pwProjId != pwp.PersistentId)
                    mismatch = true;

                isEnabled = !mismatch;
            }

            /* Check if is internal participant */

            var userParticipant = WsgClient.ProjectParticipants.GetAll(bcProjectGuid, x => x.IsActive, x => x.Project.Id == project.Id && x.Account.Email == CurrentUser)
                                     .FirstOrDefault();
            isInternalParticipant = userParticipant != null ? userParticipant.IsActive : false;

            return true;
        }

        /* Syncs required pw project metadata (path, name and uri) with the cloud. */
        public void SyncPWAttributes(int projectId,string currentPath, string currentName, string currentUri)
        {
            var ds = ProjectWise.Datasource.CreateFromActive();
            var pwp = ds.Projects.MakeFromLocalId(projectId);
            var bcKey = GetExistingBCProjectId(ds, pwp);

            var project = WsgClient.Projects.Get(bcKey, x => new { x, x.Attributes }, x => x.BentleyConnectKey == bcKey);

            if (project == null) return;

            /* Continue if projects match */
            var pwProjId = ProjectInfoTranslator.GetGuidProjectAttribute(project.Attributes, "PW_PROJ_ID");
            if (pwProjId == Guid.Empty || pwProjId == pwp.PersistentId)
            {
                /* Sync attributes with the cloud if they do not match what is written on the cloud */
                var changedAttributes = new List<BTSTypes.Attribute>();

                var storedPath = ProjectInfoTranslator.GetStringProjectAttribute(project.Attributes, "PW_PROJ_PATH");
                if (storedPath == null || currentPath != storedPath)
                    changedAttributes.Add(new BTSTypes.Attribute(currentPath) { Name = "PW_PROJ_PATH" });

                var storedName = ProjectInfoTranslator.GetStringProjectAttribute(project.Attributes, "PW_PROJ_NAME");
                if (storedName == null || currentName != storedName)
                    changedAttributes.Add(new BTSTypes.Attribute(currentName) { Name = "PW_PROJ_NAME" });

                var storedUri = ProjectInfoTranslator.GetStringProjectAttribute(project.Attributes, "PW_PROJ_URI");
                if (storedUri == null || currentUri != storedUri)
                    changedAttributes.Add(new BTSTypes.Attribute(currentUri) { Name = "PW_PROJ_URI" });

                if (changedAttributes.Count > 0)
                {
                    var requests = new List<ICrudRequestMessage>();
                    foreach (var attribute in changedAttributes)
                    {
                        var existing = project.Attributes.SingleOrDefault(x => x.Name == attribute.Name);
                        if (existing != null)
                        {
                            /* Attribute already exists on the cloud, update its value */
                            requests.Add(WsgClient.ProjectAttributes.UpdateRequest(bcKey, existing.Id,
                                new ProjectAttribute { Value = attribute.Value }, x => x.Value));
                        }
                        else
                        {
                            /* Attribute is missing on the cloud, create it */
                            requests.Add(WsgClient.ProjectAttributes.CreateRequest(bcKey, attribute.Name, attribute.DataType, attribute.Value, project.Id));
                        }
                    }

                    WsgClient.ExecuteMultipartRequest(requests);
                }
            }
        }

        /* Returns an array of guids of projects that are in the PW database and whose connect guids were in supplied list */
        private Guid[] GetPwGuids(ProjectWise.Datasource ds, IEnumerable<string> bcProjects)
        {
            var bcProCount = bcProjects.Count();
            if (bcProCount == 0)
                return new Guid[0];

            /* Guard SQL against injections */
            if (bcProjects.Any(x => x.Contains("'")))
                throw new ArgumentException("invalid bcProjects");

            var batchSize = 100; /* Process batches of 100 record ids */

            var retrieved = new List<Guid>(); /* Add PW project guids here */
            for (var start = 0; start < bcProCount; start += batchSize)
            {
                // Skip current batch. Then Take 'batch' number of items after that batch.
                // Select each item as string. Then make comma separated string list of bcProject guids of that batch
                var vals = string.Join(",", bcProjects.Skip(start).Take(batchSize).Select(x => string.Format("'{0}'", x)));
                var currentBatch = ds.SQL.Select(
                    string.Format
                    (@"select o_projguid
                                                            from dms_projprop
                                                            where o_stringval in ({1}) and o_classguid = '{0}' and o_propid = 4",
                    /* The propname is 'dloBCProject.Key', which has a propid of 4. */
                    BCProjectClassGuid, vals));

                retrieved.AddRange(currentBatch.Select(row => Guid.Parse((string)row.Values[0].Data)));
            }

            return retrieved.ToArray();
        }

        /* Gets all the projects that are currently enabled */
        public Guid[] GetEnabledProjects()
        {
            var ds = ProjectWise.Datasource.CreateFromActive();
            /* Get all Connect services that have transmittals enabled */
            var myProjs = WsgClient.Operations.GetAllOwnedProjects()
                            .Where(x => x.IsEnabled == true)
                            .Select(x => x.BentleyConnectKey).ToList();

            return GetPwGuids(ds, myProjs);
        }
    }
}
