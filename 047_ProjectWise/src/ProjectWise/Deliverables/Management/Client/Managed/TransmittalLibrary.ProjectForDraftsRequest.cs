/*
 * Builds a request for the project whose Uri equals the given connect key, together with the
 * related data the project needs. The key is logged first, then the client's project set is asked
 * for a get-all request that carries both a projection naming what to load and a filter on the
 * Uri.
 */
using System;
using System.Linq;
using Bentley.Bts.BtsAudit;
using Bentley.Bts.Utilities.AsyncBridge;
using BTSTypes;
using BTSTypes.Objects;
using EB = Eb.Library.Client.API;
using WSGSharp;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using Bentley.Connect.Client.API;
using Bentley.ServiceModel.Http;
using Bentley.WebServicesGateway.Client;
using Eb.Library.Client.API.Common;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using Uploader;
using ProjectWiseConstants = ProjectWise.Deliverables.Management.Common.BentleyConnect.ProjectWiseConstants;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {        
        /// <summary>
        /// Gets the request for Bts Project with given Bentley Connect Key
        /// </summary>
        /// <param name="bentleyConnectKey">The Bentley Connect Key</param>
        protected IGetAllRequestMessage<Project> GetTransmittalProjectForDraftsRequest(ILogContext logScope, string bentleyConnectKey)
        {
            IGetAllRequestMessage<Project> req = null;

            // Logging happens before the request is built, so the key is recorded even if building
            // the request throws.
            logScope.Log("Client.Projects.GetAllRequest ({0})", bentleyConnectKey);

            // The projection loads each cover letter template with its file, each purpose with its
            // responses, only the manager's email, and the participants with their user info. It
            // also loads attribute template sets down to attributes and predefined values, and the
            // current matrix with its rows and file name.
            req = this.m_wsgClient.Projects.GetAllRequest(bentleyConnectKey, x =>

                new
                {
                    x,
                    x.Attributes,
                    x.SchedulingSettings,
                    CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new { p, p.File }),
                    Purposes = x.Purposes.Select(p => new { p, p.Responses }),
                    ProjectManager = new { Account = new { x.ProjectManager.UserInfo.Email } },
                    Participants = x.ProjectParticipants.Select(pp => new { pp, pp.UserInfo }),
                    PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new { s, ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new { a, a.Attributes, a.PredefinedValues }) }),
                    CurrentDxMatrix = new { x.CurrentDxMatrix, x.CurrentDxMatrix.Rows, x.CurrentDxMatrix.File.Name },
                },
                x => x.Uri == bentleyConnectKey,
                0, 0);

            return req;
        }
    }
}
