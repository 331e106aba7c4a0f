/*
 * Builds a single-item request for one outgoing RFI package, keyed by the package id's
 * BentleyConnectKey and Id. The lambda passed to GetRequest lists, as one nested anonymous shape,
 * the related data to select with the package: questions, answers, files, templates, recipients
 * and the users tied to the package.
 */
using BTSTypes;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace Bentley.Deliverables.Gateway
{
  public partial class TransmittalLibrary : ITransmittalLibrary
  {
    /// <summary>
    /// Static, so it uses no library instance state; everything comes from repo and id.
    /// </summary>
    public static ISingleItemRequestMessage<OutgoingRFI> GetRFIPackage(IRepository repo, PackageId id)
    {
      // Each file entry takes its Id, File and the file's Bindings. Answers add ReactedBy with
      // UserInfo and templatable properties with their template and attributes. Top-level
      // templatable properties keep only the template Id.
      return repo.OutgoingRFIs.GetRequest(id.BentleyConnectKey, id.Id, x => new
      {
        x,
        x.Attributes,
        IssuedBy = new
        {
          x.IssuedBy.UserInfo
        },
        RecalledBy = x.RecalledBy.UserInfo,
        Questions = x.Questions.Select(q => (new
        {
          q,
          Files = q.Files.Select(qf => (new
          {
            qf.Id,
            qf.File,
            qf.File.Bindings
          })),
          Answers = q.Answers.Select(a => (new
          {
            a,
            a.ReactedBy,
            a.ReactedBy.UserInfo,
            Files = a.Files.Select(qaf => (new
            {
              qaf.Id,
              qaf.File,
              qaf.File.Bindings
            })),
            TemplatableProperties = a.TemplatableProperties.Select(p => (new
            {
              p,
              p.Template,
              p.Template.Attributes
            }))
          })),
          Templates = q.RecipientAnswerPropertyTemplates.Select(p => (new
          {
            p,
            p.PredefinedValues,
            p.Attributes
          }))
        })),
        Recipients = x.Recipients.Select(r => new
        {
          r,
          r.ProjectLink,
          r.ProjectLinkInvite
        }),
        x.SentForReviewBy,
        x.SentForReviewTo,
        x.CreatedDate,
        CreatedBy = new
        {
          x.CreatedBy,
          x.CreatedBy.UserInfo
        },
        x.LastModifiedDate,
        LastModifiedBy = new
        {
          x.LastModifiedBy,
          x.LastModifiedBy.UserInfo
        },
        TemplatableProperties = x.TemplatableProperties.Select(p => (new
        {
          p,
          p.Template.Id
        })),
        TemplatablePropertyTemplates = x.TemplatablePropertyTemplates.Select(p => (new
        {
          p,
          p.Attributes,
          p.PredefinedValues
        }))
      });
    }
  }
}
