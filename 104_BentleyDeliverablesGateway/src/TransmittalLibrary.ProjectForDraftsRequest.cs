/*
 * Builds, but does not send, a WSG get-all request for the one project whose Uri equals the given
 * key, asking for the full data needed when composing drafts. The request is returned to the
 * caller, which can add it to a batch with other requests, execute the batch, and then read the
 * project from the response. The GetProjectAndSubmittalRFIInfoByUri method in the RFI file uses it
 * this way when isForDraft is true and uses the minimal project request otherwise.
 */
using System;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using Bentley.Deliverables.Common;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Newtonsoft.Json;
using WSGSharp;
using BtsFile = BTSTypes.File;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// The returned message holds no data until it has been executed through m_wsgClient,
        /// either alone or as part of a batch.
        /// </summary>
        protected IGetAllRequestMessage<Project> GetTransmittalProjectForDraftsRequest(ILogContext logScope, string bentleyConnectKey)
        {
            logScope.Log("Client.Projects.GetAllRequest ({0})", bentleyConnectKey);
            // The anonymous-type selector lists the related data to return with the project, and
            // nested Select calls reach into collections, such as each purpose's responses and
            // each template set's templates with their attributes and predefined values. The
            // filter x => x.Uri == bentleyConnectKey restricts the result to the project with that
            // key.
            return m_wsgClient.Projects
                .GetAllRequest(bentleyConnectKey, x => new
                {
                    x,
                    x.Attributes,
                    x.SchedulingSettings,
                    CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new
                    {
                        p,
                        p.File
                    }),
                    Purposes = x.Purposes.Select(p => new
                    {
                        p,
                        p.Responses
                    }),
                    ProjectManager = new
                    {
                        Account = new
                        {
                            x.ProjectManager.UserInfo.Email
                        }
                    },
                    Participants = x.ProjectParticipants.Select(pp => new
                    {
                        pp,
                        pp.UserInfo
                    }),
                    PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new
                    {
                        s,
                        ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new
                        {
                            a,
                            a.Attributes,
                            a.PredefinedValues
                        })
                    }),
                    CurrentDxMatrix = new
                    {
                        x.CurrentDxMatrix,
                        x.CurrentDxMatrix.Rows,
                        x.CurrentDxMatrix.File.Name
                    }
                }, x => x.Uri == bentleyConnectKey, 0u, 0u);
        }
    }
}
