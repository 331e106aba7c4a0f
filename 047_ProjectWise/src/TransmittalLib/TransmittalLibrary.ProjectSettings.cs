/*
 * Each public method resolves a ProjectWise project to its remote project record through
 * WsgClient, matched on BentleyConnectKey, and then acts on it. The methods remove two attributes,
 * push edited settings, or report whether transmittals are on. Each starts from the active
 * Datasource. RemoveProjectPwAttributes and IsTransmittalsEnabled treat a record as owned by this
 * project when its PW_PROJ_ID attribute is empty or equals the local project's PersistentId.
 */
using BTSTypes;
using System;
using System.Collections.Generic;
using System.Linq;
using ProjectWise;
using WSGSharp;
using TransmittalTypes;
using TransmittalLib.Helpers;
using Newtonsoft.Json;
using TransmittalTypes.Connect;
using TransmittalLib.Util;
using Microsoft.WindowsAzure.Storage.Blob;
using TransmittalLib.Types.ConnectTransmittals;
using System.IO.Compression;
using ProjectWise.Managed.ProjectWise.Utilities;
using Bentley.Connect.Client;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        public void RemoveProjectPwAttributes(int projectId, string repositoryId)
        {
            Datasource datasource = Datasource.CreateFromActive();
            ProjectId pi = datasource.Projects.MakeFromLocalId(projectId);
            // The repositoryId is used both as the record key and as the BentleyConnectKey filter,
            // and the attributes are fetched with the project.
            var nr = WsgClient.Projects.Get(repositoryId, p => new { p, p.Attributes }, p => p.BentleyConnectKey == repositoryId);
            if (nr == null)
            {
                // project is not created
                throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.ErrorProjectNotFound);
            }
            if (nr.Attributes.Length > 0)
            {
                var guid = ProjectInfoTranslator.GetGuidProjectAttribute(nr.Attributes, "PW_PROJ_ID");
                // Deletion only proceeds when the record is unclaimed or claimed by this project,
                // so a remote project tied to a different ProjectWise project keeps its
                // attributes.
                if (guid == Guid.Empty || guid == pi.PersistentId)
                {
                    var delete_requests = new List<ICrudRequestMessage>();
                    foreach(var attr in nr.Attributes)
                    {
                        // Only PW_PROJ_URI and PW_PROJ_STORAGE are removed; PW_PROJ_ID and any
                        // other attributes stay on the record.
                        if(attr.Name == "PW_PROJ_URI" || attr.Name == "PW_PROJ_STORAGE")
                        {
                            delete_requests.Add(WsgClient.ProjectAttributes.DeleteRequest(repositoryId, attr.Id));
                        }
                    }

                    // The multipart call is skipped when neither attribute is present.
                    if (delete_requests.Count > 0)
                    {
                        WsgClient.ExecuteMultipartRequest(delete_requests);
                    }
                }
            }
        }

        /// <summary>
        /// Editing project settings for some project
        /// </summary>
        /// <param name="projectId"></param>
        /// <param name="oldInfo"></param>
        /// <param name="newInfo"></param>
        public void SetProjectSettingsInformation(int projectId, PWProjectInfo oldInfo, PWProjectInfo newInfo)
        {
            Datasource datasource = Datasource.CreateFromActive();
            ProjectId pi = datasource.Projects.MakeFromLocalId(projectId);
            // The remote project id comes from the local project's existing link, not from a
            // caller-supplied key as in RemoveProjectPwAttributes.
            var bcid = GetExistingBCProjectId(datasource, pi);

            // The query pulls attribute names and ids plus each template set with its item
            // attribute templates and their attributes, and UpdateProject receives this shape as
            // nr.
            var nr = WsgClient.Projects.Get(bcid, p => new { p, 
                Attributes = p.Attributes.Select(a => new { a.Name, a.Id }),
                PackageItemAttributeTemplatesSets = p.PackageItemAttributeTemplatesSets.Select(s => new { 
                    s, 
                    ItemAttributeTemplates = s.ItemAttributeTemplates.Select(at => new { at, at.Attributes }) 
                }) 
            }, p => p.BentleyConnectKey == bcid);
            if (nr == null)
            {
                // project is not created
                throw new Exception("404 - Not Found");
            }

            // A disabled remote project is rejected before any update request is built.
            if (!nr.IsEnabled)
            {
                throw new Exception(ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.TransmittalLibrary_Editing_Settings_Disabled);
            }

            ProjectInfoTranslator.UpdateProject(bcid, WsgClient, oldInfo, newInfo, nr);
        }

        public bool IsTransmittalsEnabled(int projectId)
        {
            Datasource datasource = Datasource.CreateFromActive();
            ProjectId pi = datasource.Projects.MakeFromLocalId(projectId);
            // This overload only converts the local id to a persistent GUID and defers to the GUID
            // overload.
            return IsTransmittalsEnabled(pi.PersistentId);
        }

        public bool IsTransmittalsEnabled(Guid projectGuid)
        {
            Datasource datasource = Datasource.CreateFromActive();
            var bcProjectId = GetBCProjectId(datasource, new ProjectId(projectGuid));
            // A missing or non-GUID link returns false without contacting the service.
            if (bcProjectId == null || !Guid.TryParse(bcProjectId, out _))
            {
                return false;
            }

            BTSTypes.Project wsg_response = null;
            try
            {
                wsg_response = WsgClient.Projects.Get(bcProjectId, x => new { x, x.Attributes }, d => d.BentleyConnectKey == bcProjectId);
            }
            catch (WSGSharp.Error e)
            {
                // This specific service error means the link cannot be resolved, which is reported
                // as not enabled; any other error is rethrown.
                if (e.Message.Contains("Connection for provided BcKey can not be resolved."))
                {
                    return false;
                }
                throw;
            }

            if (wsg_response == null || !wsg_response.IsEnabled)
            {
                return false;
            }

            var enabled = false;
            var projectId = ProjectInfoTranslator.GetGuidProjectAttribute(wsg_response.Attributes, "PW_PROJ_ID");
            // For example, a record whose PW_PROJ_ID yields Guid.Empty counts as enabled, while
            // one holding another project's GUID returns false.
            if (projectId == Guid.Empty || projectId == projectGuid)
            {
                enabled = true;
            }

            return enabled;
        }
    }
}
