/*
 * Stands in for the repository client with generated data when the mock repository name is
 * configured. For each class type it lazily creates a numbered list of models on the first request
 * and keeps it in a static cache shared by all instances. The list and basket overrides filter
 * that cached list by display name. Id lookups rebuild models from the ids alone, since each id is
 * the class type's numeric value times 10000 plus an index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using static BTSTypes.Operations;

namespace Bentley.Deliverables.Gateway.Helpers
{
    class EbClientMockData : EbClient
    {
        /// <summary>
        /// Passes no log scope and skips client setup, so the base SDK client and configuration
        /// stay null.
        /// </summary>
        public EbClientMockData(AssetWiseConfiguration eBStorageSettings) : base(eBStorageSettings, null, false)
        {
        }

        public override Task<ICollection<EbObjectModel>> GetAvailableEbObjectsAsync(EbObjectClassType eBObjectType,
            string filterString,
            ICollection<int> existingIds,
            uint topCount,
            uint page)
        {
            if (!s_cache.ContainsKey(eBObjectType))
            {
                s_cache[eBObjectType] = GenerateRandomData(eBObjectType);
            }

            // Keeps models whose display name contains the text, ignoring case under the current
            // culture, then pages the result. For example, page 1 with topCount 20 returns matches
            // 21 to 40.
            return Task.FromResult<ICollection<EbObjectModel>>(s_cache[eBObjectType].Where(s => string.IsNullOrEmpty(filterString) || s.DisplayName.IndexOf(filterString, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                                             .ToList()
                                                                             .Skip((int)(page * topCount))
                                                                             .Take((int)topCount)
                                                                             .ToList());
        }

        public override Task<ICollection<EbObjectModel>> GetAvailableEbObjectsFromBasketAsync(EbObjectClassType eBObjectType,
                                                                                              string filterString,
                                                                                              ICollection<int> existingIds,
                                                                                              uint topCount,
                                                                                              uint page)
        {
            if (!s_cache.ContainsKey(eBObjectType))
            {
                s_cache[eBObjectType] = GenerateRandomData(eBObjectType);
            }

            // Takes every fourth cached model (indexes 0, 4, 8, and so on), orders them by
            // GetHashCode, then applies the display-name filter.
            return Task.FromResult<ICollection<EbObjectModel>>(s_cache[eBObjectType].Where((x, i) => i % 4 == 0)
                                                                            .OrderBy(a => a.GetHashCode())
                                                                            .Where(s => string.IsNullOrEmpty(filterString) || s.DisplayName.IndexOf(filterString, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                                            .ToList());
        }

        public override Task<ICollection<EbObjectModel>> GetEbObjectsAsync(EbObjectClassType eBObjectType, IEnumerable<int> ids)
        {
            // Subtracts the type's id start so that CreateEbObject can add it back. For example,
            // with a start of 30000, id 30007 gives index 7 and Id "30007". Every id gets a model,
            // so none is marked NotFound.
            return Task.FromResult<ICollection<EbObjectModel>>(ids.Select(i => CreateEbObject(eBObjectType, i - GetIdStart(eBObjectType))).ToList());
        }

        private List<EbObjectModel> GenerateRandomData(EbObjectClassType eBObjectType, int min = 50, int max = 500)
        {   // gets a random number between 50 and 500
            // Random.Next excludes the max value, so a list holds from 50 to 499 models, indexed
            // from 1.
            Random rand = new Random();
            var randomNumber = rand.Next(min, max);
            return Enumerable.Range(1, randomNumber).Select(i => CreateEbObject(eBObjectType, i)).ToList();
        }

        private EbObjectModel CreateEbObject(EbObjectClassType eBObjectType, int i)
        {
            int start = GetIdStart(eBObjectType);
            var id = (start + i).ToString();
            var type = eBObjectType.ToString();
            // Only Id, DisplayName and Url are set, and the URL ends with the display name.
            var display = $"{type}-{i}:EB";
            return new EbObjectModel()
            {
                Id = id,
                DisplayName = display,
                Url = "http://google.com/search?source=" + display
            };
        }

        private int GetIdStart(EbObjectClassType eBObjectType)
        {
            // Multiplies the enum's underlying value by 10000, giving each class type its own
            // block of ids, since no list exceeds 499 models.
            return (int)eBObjectType * 10000;
        }

        /// <summary>
        /// Static, so the generated lists are shared by every instance and are never cleared or
        /// regenerated.
        /// </summary>
        static readonly Dictionary<EbObjectClassType, List<EbObjectModel>> s_cache = new Dictionary<EbObjectClassType, List<EbObjectModel>>();
    }
}
