/*
 * Builds a request for one incoming RFI package, together with a description of which related
 * records should come back with it. That description names the issuer, the recaller, the
 * recipients with their answers and answer files, and the questions with their files. Each file
 * also carries its bindings.
 */
using System.Linq;
using System.Linq.Expressions;
using Bentley.Bts.ServiceProvider._1v0.OperationsModel;
using BTSTypes;
using WSGSharp;

namespace TransmittalLib {
    public partial class TransmittalLibrary {
        /// <summary>
        /// The package id supplies two values to the repository lookup: its BentleyConnectKey and
        /// its Id.
        /// </summary>
        public static ISingleItemRequestMessage<IncomingRFI> GetSubmittalRFIPackage(Repository repo, PackageId id) {
            // Each name in the anonymous-type projection asks for one related record or
            // collection, and the nested Selects reach down to file bindings. Removing an entry
            // drops that data from the requested shape.
            return repo.IncomingRFIs.GetRequest(id.BentleyConnectKey, id.Id,
    x => new {
        x,
        x.IssuedBy,
        x.RecalledBy,
        RfiRecipients = x.RfiRecipients.Select(r =>
              new {
                  r,
                  r.Recipient,
                  Answers = r.Answers.Select(a => new {
                      a,
                      Files = a.Files.Select(qaf => new {
                          qaf.Id,
                          qaf.File,
                          qaf.File.Bindings,
                      }),
                  })
              }),
        Questions = x.Questions.Select(q => new {
            q,
            Files = q.Files.Select(qf => new {
                qf.Id,
                qf.File,
                qf.File.Bindings,
            }),
        }),
    });
        }
    }
}
