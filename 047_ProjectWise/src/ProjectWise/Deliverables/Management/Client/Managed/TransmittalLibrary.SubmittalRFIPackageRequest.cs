/*
 * Builds a single-item request for one incoming RFI package, using a projection that names the
 * related issuer, recall, recipients with their answers, questions, files with their bindings, and
 * property templates along with the package itself.
 */
using BTSTypes;
using Bentley.Bts.Utilities.AsyncBridge;
using BTSTypes.Objects;
using WSGSharp;
using ProjectWise.Managed.API;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
	public partial class TransmittalLibrary
	{
		/// <summary>
		/// The lookup uses both parts of the package id, the BentleyConnectKey and the Id.
		/// </summary>
		public static ISingleItemRequestMessage<IncomingRFI> GetSubmittalRFIPackage(Repository repo, PackageId id)
		{
			var rfiLibrary = repo.IncomingRFIs;
			// Each nested Select reaches one level deeper, for example from a recipient to its
			// answers and then to each answer's files and templates.
			return rfiLibrary.GetRequest(id.BentleyConnectKey, id.Id, x =>
				new
				{
					x,
					x.Attributes,
					x.IssuedBy,
					x.RecalledBy,
					RfiRecipients = x.RfiRecipients.Select(r =>
						new
						{
							r,
							r.Recipient,
							Answers = r.Answers.Select(a =>
								new
								{
									a,
									Files = a.Files.Select(qaf => new { qaf.Id, qaf.File, qaf.File.Bindings }),
									TemplatableProperties = a.TemplatableProperties.Select(p => new { p, p.Template, p.Template.Attributes })
								})
						}),

					Questions = x.Questions.Select(q =>
						new
						{
							q,
							Files = q.Files.Select(qf => new { qf.Id, qf.File, qf.File.Bindings }),
							RecipientAnswerPropertyTemplates = q.RecipientAnswerPropertyTemplates.Select(p => new { p, p.PredefinedValues, p.Attributes })
						}),
					TemplatableProperties = x.TemplatableProperties.Select(p => new { p, p.Template, p.Template.Attributes, p.Template.PredefinedValues }),
				});
		}
	}
}
