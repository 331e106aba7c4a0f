/*
 * Tests the pick list that GetEBPropertyValueList builds for a package attribute against a local
 * HTTP service. Documents plays that service: it answers a basket folder with its related items,
 * and answers a document query with those of three fixed documents that its filter keeps. The test
 * checks which codes come back for an exclusion list alone, for a search text, and for the basket.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Tests;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    /// <summary>The eB pick list of a package attribute, against an eB service (WSG) on the local listener.</summary>
    [Collection("deliverables services")]
    public class EbPickListTests
    {
        /// <summary>
        /// Each document is its id, code and name.
        /// </summary>
        private static readonly string[][] s_documents = { new[] { "1", "D-1", "Pump data sheet" }, new[] { "2", "D-2", "Pump curve" }, new[] { "3", "D-3", "Valve list" } };

        /// <summary>The eB service: its documents that the query's filter (Id notin [...], Code/Name like '%text%') keeps.</summary>
        private static Tuple<int, string> Documents(LocalHttpServer.Request r)
        {
            // The basket holds documents 3 and 1 and one tag, 40; the request must ask for the
            // code and name of the folder's items.
            if (r.Path.Contains("/eB/BasketFolder!poly?"))
            {
                // the user's basket: a folder of documents and a tag, its related items with what the pick list shows
                Assert.Contains("AllItemsInFolder-forward-EBBaseClass!poly.Code,AllItemsInFolder-forward-EBBaseClass!poly.Name", r.Path);
                return Tuple.Create(200, @"{""instances"":[{""instanceId"":""9"",""schemaName"":""eB"",""className"":""BasketFolder"",""properties"":{""Name"":""Basket""},""relationshipInstances"":["
                    + string.Join(",", new[] { "Document 3 D-3", "Tag 40 T-40", "Document 1 D-1" }.Select(i => i.Split(' ')).Select(i => @"{""className"":""AllItemsInFolder"",""direction"":""forward"",""relatedInstance"":{""instanceId"":"""
                        + i[1] + @""",""schemaName"":""EB_ECPLUGIN_SCHEMA"",""className"":""EB_" + i[0] + @"_Item"",""properties"":{""Id"":" + i[1] + @",""Code"":""" + i[2] + @"""}}}")) + "]}]}");
            }
            if (!r.Path.Contains("/eB/Document!poly?"))
            {
                return Tuple.Create(404, "");
            }
            // The excluded ids come from the "Id notin [...]" clause, with an empty list giving
            // none. The like pattern requires the same text in its Code and Name parts.
            string filter = Uri.UnescapeDataString(Regex.Match(r.Path, @"\$filter=([^&]*)").Groups[1].Value);
            var excluded = Regex.Match(filter, @"Id notin \[([\d,]*)\]").Groups[1].Value.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var like = Regex.Match(filter, @"Code like '%([^%']*)%' or Name like '%\1%'");
            // Any filter must start with the exclusion, and a filter that mentions like must have
            // the shape above.
            Assert.True(filter.StartsWith("Id notin [") && (like.Success || !filter.Contains("like")), filter);
            // A document is kept if its id is not excluded and, with a search, its code or name
            // holds the text, ignoring case: "pump" keeps D-1 and D-2 but not "Valve list".
            var kept = s_documents.Where(d => !excluded.Contains(d[0])
                && (!like.Success || (d[1] + "\n" + d[2]).IndexOf(like.Groups[1].Value, StringComparison.OrdinalIgnoreCase) >= 0));
            return Tuple.Create(200, @"{""instances"":[" + string.Join(",", kept.Select(d => @"{""instanceId"":""" + d[0]
                + @""",""schemaName"":""eB"",""className"":""Document"",""properties"":{""Id"":" + d[0] + @",""Code"":""" + d[1] + @""",""Name"":""" + d[2] + @"""}}")) + "]}");
        }

        [Fact]
        public void ThePickListOffersTheDocumentsNotYetChosenThatHoldTheSearchTextOrAreInTheBasket()
        {
            DeliverablesServices.Start();
            var library = TransmittalLibrary.GetInstance();
            var log = new LogScope("tests").Start("eB pick list");
            using (var eb = new LocalHttpServer { Respond = Documents })
            {
                var settings = new EBStorageSettings(Guid.NewGuid(), "Plant", eb.BaseUri + "ws/v2.5/Repositories/Bentley.eB--local,Plant", eb.BaseUri + "portal", false);

                // Excluding id 2 with no search text leaves D-1 and D-3.
                var all = library.GetEBPropertyValueList(log, settings, PWRFIAttributeRole.EBDocument, false, null, new List<int> { 2 }, 10, 0);
                var pumps = library.GetEBPropertyValueList(log, settings, PWRFIAttributeRole.EBDocument, false, "pump", new List<int>(), 10, 0);

                Assert.Equal(new[] { "D-1", "D-3" }, all.Select(e => e.Code));
                Assert.Equal(new[] { "D-1", "D-2" }, pumps.Select(e => e.Code));
                // Neither of the first two calls is expected to touch the basket; every request is
                // a document query under the repository's address.
                Assert.All(eb.Requests, r => Assert.StartsWith("/ws/v2.5/Repositories/Bentley.eB--local,Plant/eB/Document!poly?", r.Path));

                var basket = library.GetEBPropertyValueList(log, settings, PWRFIAttributeRole.EBDocument, true, null, new List<int> { 3 }, 10, 0);
                // Only D-1 is expected: document 3 is excluded and the tag is not offered.
                Assert.Equal(new[] { "D-1" }, basket.Select(e => e.Code));
            }
        }
    }
}
