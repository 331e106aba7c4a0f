/*
 * Builds the request that loads one incoming package with its related entities, and refreshes a
 * draft transmittal's documents against ProjectWise. MergeDraftWithProjectWise queries the
 * document guid and flags for all draft documents in one search. It then marks each document as
 * missing or, when found, sets IsRefMaster from its flags.
 */
using Bentley.Connect.Client;
using Bentley.Bts.ServiceProvider;
using BTSTypes;
using System;
using System.Linq;

using WSGSharp;
using ProjectWise;

using PWTr = TransmittalTypes;
namespace TransmittalLib
{
    /// <summary>
    /// A class that provides various services for managing checksheets, items, responses, submittals.
    /// </summary>
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// A document's IsRefMaster becomes true when its Flags share any bit with this mask: flags
        /// 0x20000 give true, and flags 0x40000 give false.
        /// </summary>
        private const int RefMasterFlagsMask = 0x3A0000;

        #region Incoming

        /// <summary>
        /// Single-item get for id.Id in id.BentleyConnectKey. It expands the issuer, the recaller,
        /// folders with their parents, items with file, bindings and folder, the cover letter, the
        /// file, and possible responses with their type.
        /// </summary>
        public static ISingleItemRequestMessage<IncomingPackage> GetSubmittalPackage(Repository repo, PackageId id)
        {
            return repo.IncomingPackages.GetRequest(id.BentleyConnectKey, id.Id,
                x => new
                {
                    x.IssuedBy,
                    x.RecalledBy,
                    Folders = x.Folders.Select(f => new { f, f.ParentFolder }),
                    Items = x.Items.Select(i => new { i, 
                        i.File, 
                        Bindings = i.File.Bindings, 
                        i.Folder }),
                    x.CoverLetterFile,
                    x.File,
                    PossibleResponses = x.PossibleResponses.Select(pr => new { pr, Type = pr.Type})
                });
        }

        #endregion


        #region OAR Transmittal
        private static void MergeDraftWithProjectWise(ProjectWise.Datasource ds, PWTr.PWTransmittal tr)
        {
            //  do nothing if no documents
            if (!tr.Documents.Any()) return;

            var where = new ProjectWise.Query.ItemReference(ProjectWise.Buffer.Type.Document);
            var projection = new[] { new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.DocumentGuid), new ProjectWise.Query.ItemPropertyReference(ProjectWise.Document.Buffer.Property.Flags) };

            var sc = new ProjectWise.Query.SearchContext(where, projection);
            sc.auxParameters.Add(ProjectWise.Query.AuxParameter.Make(ProjectWise.Query.AuxParameter.PurposeFindDocGuids, tr.Documents.Select(x => x.PwItemId)));

            //  "Transmittal_Draft XML document isn't completely synced with ProjectWise document state"
            object[][] rows = ds.Query.FindItems(sc, null);
            // Column 0 is the document guid and column 1 the flags, following the projection
            // order. A guid returned twice would make ToDictionary throw.
            var dict = rows.ToDictionary(x => (System.Guid)x[0], x => (int)x[1]);

            foreach (var doc in tr.Documents)
            {
                // A document without a ProjectWise guid gets IsMissing and IsRefMaster both false.
                // A document whose guid is not found is marked missing and keeps its previous
                // IsRefMaster.
                if (System.Guid.Empty == doc.PwItemId)
                    doc.IsMissing = doc.IsRefMaster = false;
                else
                {
                    int flg;
                    doc.IsMissing = !dict.TryGetValue(doc.PwItemId, out flg);
                    if (!doc.IsMissing) doc.IsRefMaster = (0 != (RefMasterFlagsMask & flg));
                }
            }
        }
        #endregion
    }
}
