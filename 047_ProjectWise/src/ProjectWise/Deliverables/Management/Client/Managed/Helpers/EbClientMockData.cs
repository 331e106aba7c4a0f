/*
 * Serves generated sample objects instead of real query results by overriding three EbClient query
 * methods. The two list queries lazily fill a static per-type cache with a random number of
 * objects. Every instance in the process then shares that list for a type, so names and ids stay
 * stable across calls. One list query filters the cached list by display name and pages it. The
 * other returns a filtered, reordered quarter of it as a basket. The lookup by id does not read
 * the cache and rebuilds each object from its id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Bentley.Pw.Structured.Ents.EncapWithoutRights;
using BTSTypes.Operations;
using ProjectWise.Deliverables.Management.Client.Managed.ConnectPubApi;
using ProjectWise.Deliverables.Management.Client.Managed.Model;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal class EbClientMockData : EbClient
    {
        public EbClientMockData(AssetWiseConfiguration eBStorageSettings)
            : base(eBStorageSettings, false)
        {
        }

        // cache with generated ebobjects
        private static readonly Dictionary<EbObjectClassType, List<EbObjectModel>> s_cache =
            new Dictionary<EbObjectClassType, List<EbObjectModel>>();

        public override Task<ICollection<EbObjectModel>> GetAvailableEbObjectsAsync(
            AssetWiseConfiguration eBStorageSettings,
            EbObjectClassType eBObjectType,
            string filterString,
            ICollection<int> existingIds,
            UInt32 topCount,
            UInt32 page)
        {
            // Generation happens only on a type's first request, so later pages are cut from the
            // same list.
            if (!s_cache.ContainsKey(eBObjectType))
            {
                // fill cache with random generated data
                s_cache[eBObjectType] = GenerateRandomData(eBObjectType);
            }

            var filteredList = s_cache[eBObjectType]
                .Where(s => string.IsNullOrEmpty(filterString)
                || s.DisplayName.IndexOf(filterString, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList();

            // Page is zero-based: with topCount 20 and page 2, the first 40 matches are skipped
            // and matches 41 to 60 are returned. A page past the end gives an empty collection.
            ICollection<EbObjectModel> ebObjects = filteredList.Skip((int)(page * topCount)).Take((int)topCount).ToList();
            return Task.FromResult(ebObjects);
        }

        private List<EbObjectModel> GenerateRandomData(EbObjectClassType eBObjectType, int min = 50, int max = 500)
        {
            var rnd = new System.Random();

            // The upper bound of Random.Next is exclusive, so the defaults give 50 to 499 objects.
            var nDocuments = rnd.Next(min, max);
            var documents = Enumerable.Range(1, nDocuments).Select(i => CreateEbObject(eBObjectType, i)).ToList();

            return documents;
        }

        private EbObjectModel CreateEbObject(EbObjectClassType eBObjectType, int i)
        {
            var idStart = GetIdStart(eBObjectType);
            // Ids are offset per type: for a type whose numeric value is 2 and i = 7, Id is
            // "20007" and DisplayName is the type name followed by "-7:EB".
            var displayName = $"{eBObjectType.ToString()}-{i}:EB";
            return new EbObjectModel()
            {
                Id = (idStart + i).ToString(),
                DisplayName = displayName,
                Url = "http://google.com/search?source=" + displayName
            };
        }

        private int GetIdStart(EbObjectClassType eBObjectType)
        {
            // each object type has own 'Assets ids' block, with max size 10000 objects for type
            return 10000 * (int)eBObjectType;
        }

        public override Task<ICollection<EbObjectModel>> GetAvailableEbObjectsFromBasketAsync(
            AssetWiseConfiguration eBStorageSettings,
            EbObjectClassType eBObjectType,
            string filterString,
            ICollection<int> existingIds,
            UInt32 topCount,
            UInt32 page)
        {
            if (!s_cache.ContainsKey(eBObjectType))
            {
                s_cache[eBObjectType] = GenerateRandomData(eBObjectType);
            }

            // The basket takes indexes 0, 4, 8 and so on. The shown model does not override
            // GetHashCode, so the order follows the cached instances' default hash codes. That
            // order is arbitrary but repeats for the same cached objects, and every match is
            // returned at once.
            var src = s_cache[eBObjectType];

            // select every 4'th asset data
            var sourceBasket = src.Where((x, i) => i % 4 == 0).OrderBy(a => a.GetHashCode());

            // apply filter if it's needed
            ICollection<EbObjectModel> ebObjects = sourceBasket.Where(s => string.IsNullOrEmpty(filterString)
                                                   || s.DisplayName.IndexOf(filterString, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList();
            return Task.FromResult(ebObjects);
        }

        public override Task<ICollection<EbObjectModel>> GetEbObjectsAsync(
            AssetWiseConfiguration eBStorageSettings,
            EbObjectClassType eBObjectType,
            IEnumerable<int> ids)
        {
            // The type offset is subtracted from each id and CreateEbObject adds it back. So, for
            // type value 2, id 20007 gives i = 7 and Id "20007" again, even for ids that were
            // never generated.
            ICollection<EbObjectModel> result = ids.Select(i => CreateEbObject(eBObjectType, i - GetIdStart(eBObjectType))).ToList();
            return Task.FromResult(result);
        }
    }
}
