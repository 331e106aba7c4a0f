/*
 * Builds a request for one incoming RFI, addressed by the package's connect key and id, whose
 * projection lambda names the RFI and the related data to return with it: issuer, recaller,
 * attributes, recipients with their answers, questions, and templatable properties, each nested
 * down to files, bindings, templates and predefined values.
 */
using System.Linq;
using BTSTypes;
using WSGSharp;
namespace Bentley.Deliverables.Gateway
{
	public partial class TransmittalLibrary : ITransmittalLibrary
	{
		public static ISingleItemRequestMessage<IncomingRFI> GetSubmittalRFIPackage(Repository repo, PackageId id) => repo.IncomingRFIs.GetRequest(id.BentleyConnectKey, id.Id, x => new {
			x,
			x.Attributes,
			x.IssuedBy,
			x.RecalledBy,
			RfiRecipients = from r in x.RfiRecipients
			select new {
				r,
				Recipient = r.Recipient,
				Answers = from a in r.Answers
				select new {
					a,
					Files = from qaf in a.Files
					select new {
						Id = qaf.Id,
						File = qaf.File,
						Bindings = qaf.File.Bindings
					},
					TemplatableProperties = from p in a.TemplatableProperties
					select new {
						p,
						Template = p.Template,
						Attributes = p.Template.Attributes
					}
				}
			},
			Questions = from q in x.Questions
			select new {
				q = q,
				Files = from qf in q.Files
				select new {
					// Question files mirror answer files: the link id, the file and its bindings.
					Id = qf.Id,
					File = qf.File,
					Bindings = qf.File.Bindings
				},
				RecipientAnswerPropertyTemplates = from p in q.RecipientAnswerPropertyTemplates
				select new {
					p = p,
					PredefinedValues = p.PredefinedValues,
					Attributes = p.Attributes
				}
			},
			TemplatableProperties = from p in x.TemplatableProperties
			select new {
				// Top-level properties also carry the template's predefined values, whereas answer
				// properties take only the template and its attributes.
				p = p,
				Template = p.Template,
				Attributes = p.Template.Attributes,
				PredefinedValues = p.Template.PredefinedValues
			}
		});
	}
}
