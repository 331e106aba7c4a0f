/*
 * Builds a request message for a single outgoing RFI package in a repository, located by the
 * package id's BentleyConnectKey and Id and paired with a projection lambda that reaches from the
 * RFI into its related records.
 */
using BTSTypes;
using BTSTypes.Analytics;
using BTSTypes.Security;
using BtsAudit;
using Microsoft.Win32;
using System.Linq;
using BTSTypes.Extensions;
using System.Linq.Expressions;
using Microsoft.WindowsAzure.Storage;
using Newtonsoft.Json;
using System.IO;
using System.Web;
using System.Xml.XPath;
using WSGSharp;
using BentleyConnectClient.Auth;
using BtsExportJobs.Azure;
using BtsExportJobs.Bim360;
using BtsExportJobs.Bim360.Entities.FromCloud;
using BtsExportJobs.ProjectWise;
using BtsExportJobs.ProjectWise.ProcessorLink;
using BtsExportJobs.Util;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage.Queue;
using Microsoft.WindowsAzure.Storage.Queue.Protocol;
using BRIRIBEX.Model.Enum;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Reads repo.OutgoingRFIs directly, so a null repo throws before any request is built.
        /// </summary>
        public static WSGSharp.ISingleItemRequestMessage<BTSTypes.OutgoingRFI> GetRFIPackage(BTSTypes.Repository repo, BTSTypes.PackageId id)
        {
            // The projection keeps the RFI itself as x and adds, at several depths, the issuer's
            // account, the recaller's account, and each question with its files and answers. Each
            // answer carries its ReactedBy party, that party's account and its own files. Each
            // recipient carries its ProjectLink and ProjectLinkInvite, and SentForReviewBy and
            // SentForReviewTo are also included. Question files and answer files use the same Id,
            // File and File.Bindings shape.
            return repo.OutgoingRFIs.GetRequest(
              id.BentleyConnectKey,
              id.Id,
              x => new
              {
                x,
                IssuedBy = new
                {
                  x.IssuedBy.Account
                },
                RecalledBy = x.RecalledBy.Account,
                Questions = x.Questions
                  .Select(
                    q => new
                    {
                      q,
                      Files = q.Files
                        .Select(
                          qf => new
                          {
                            qf.Id,
                            qf.File,
                            qf.File.Bindings
                          }
                        ),
                      Answers = q.Answers
                        .Select(
                          a => new
                          {
                            a,
                            a.ReactedBy,
                            a.ReactedBy.Account,
                            Files = a.Files
                              .Select(
                                qaf => new
                                {
                                  qaf.Id,
                                  qaf.File,
                                  qaf.File.Bindings
                                }
                              )
                          }
                        )
                    }
                  ),
                Recipients = x.Recipients.Select(
                  r => new
                  {
                    r,
                    r.ProjectLink,
                    r.ProjectLinkInvite
                  }
                ),
                x.SentForReviewBy,
                x.SentForReviewTo
              }
            );
        }
    }
}
