/*
 * Wraps a repository SDK client to fetch documents, locations, tags and projects and turn them
 * into EbObjectModel items, each with a browser link. The constructor derives the HTTP root and
 * the repository name from the configured gateway URL. Most queries send a typed filter (excluded
 * ids, code or name match, ordering by code, paging) to the SDK collection for the class type. The
 * basket path instead reads every basket folder and filters its items in memory. Results pass
 * through ProcessEbObjects or ProcessEbObjectsFromBasket, which both use
 * CreateEbRepositoryUrlPrefix and CreateEbObjectToEbRepositoryUrl to build classic-portal or
 * new-portal links.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using System.Threading.Tasks;

using static BTSTypes.Operations;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public partial class EbClient
    {
        /// <summary>
        /// SDK client that every query goes through. It stays null when the constructor is called
        /// with initializeClient false, which is the path the mock subclass takes.
        /// </summary>
        private readonly Eb.Client.EbClient m_ebClient;
        /// <summary>
        /// May be null, because the mock subclass passes null, so every logging call uses the
        /// null-conditional operator.
        /// </summary>
        private ILogContext m_logScope;

        /// <summary>
        /// Supplies the portal URL, the classic-portal switch and the gateway URL when links are
        /// built. It is assigned only on the initializing path of the constructor.
        /// </summary>
        private readonly AssetWiseConfiguration m_configuration;

        /// <summary>
        /// Gives, for each class type, the number written into the t= parameter of classic-portal
        /// links. The indexer lookup throws KeyNotFoundException for a class type that is not
        /// listed here.
        /// </summary>
        private static Dictionary<EbObjectClassType, int> s_eBObjectClassMapper = new Dictionary<EbObjectClassType, int>
        {
            { EbObjectClassType.Unknown, 0 },
            { EbObjectClassType.Document, 3 },
            { EbObjectClassType.Location, 12 },
            { EbObjectClassType.Project, 9 },
            { EbObjectClassType.Tag, 212 },
        };

        /// <summary>
        /// Builds the SDK client over an HttpClient that authenticates as the current user through
        /// a SAML token handler and retries through a retry handler. With initializeClient false it
        /// returns right after storing the log scope, so the configuration and the SDK client stay
        /// null.
        /// </summary>
        public EbClient(AssetWiseConfiguration assetWiseConfiguration, ILogContext logScope, bool initializeClient = true)
        {
            m_logScope = logScope;

            if (!initializeClient)
            {
                return;
            }

            m_configuration = assetWiseConfiguration;

            HttpClient httpClient = HttpClientFactory.Create(new WSGSharp.Authentication.SamlCurrentUserTokenProvider().CreateHandler(), new WSGSharp.MessageHandlers.RetryMessageHandler());
            // The base address is the gateway URL cut just before its repositories part (see
            // GetGatewayRootURL). If the gateway or portal URL is missing, GetGatewayRootURL
            // returns null and the Uri constructor throws here.
            httpClient.BaseAddress = new Uri(GetGatewayRootURL(assetWiseConfiguration));

            // The repository name is taken from the last segment of the same gateway URL and is
            // handed to the SDK client separately from the base address.
            m_ebClient = new Eb.Client.EbClient(httpClient, GetGatewayRepository(assetWiseConfiguration));
        }

        // available objects

        /**
         * EbAccessHelper.GetAsync() does not return only the Documents from the document basket.
         * All the baskets are returned (project, location, document, etc..).
         * This was done as a workaround until there is a fix made at the eb sdk level
         */
        public virtual async Task<ICollection<EbObjectModel>> GetAvailableEbObjectsFromBasketAsync(EbObjectClassType eBObjectType, 
                                                                                                   string filterString, 
                                                                                                   ICollection<int> existingIds, 
                                                                                                   uint topCount, 
                                                                                                   uint page)
        {
            // Requests every basket folder, projecting only Id, Code and Name of its items, so the
            // class-type check, the exclusion of chosen ids and the mapping below all run in
            // memory.
            var basketFolders = await m_ebClient.BasketFolders.GetAsync(f => new { f, Items = f.AllItemsInFolder.Select(item => new { item.Id, item.Code, item.Name }) }).ConfigureAwait(false);

            // Flattens the items of all folders, so an item held in more than one folder is kept
            // once per folder. The result is null only when the folder request itself returned
            // null.
            var ebObjects = basketFolders?.SelectMany(f => f.AllItemsInFolder.Where(item =>
            {
                // Items are read through the entity interface to reach their server class name,
                // and null entries are dropped.
                WSGSharp.IWsgEntity entity = item;
                if (entity == null)
                {
                    return false;
                }

                // An item is kept only when its class name splits on underscores into at least
                // three parts. For example, a three-part name whose middle part is "tag" matches
                // Tag.
                var classNameParts = entity.Metadata.ClassName.Split('_');
                if (classNameParts.Length < 3)
                {
                    return false;
                }

                // The second part is parsed ignoring case, and it must equal the requested type.
                // Ids already chosen by the caller are excluded.
                return Enum.TryParse(classNameParts[1], true, out EbObjectClassType className) &&
                       className == eBObjectType &&
                       !existingIds.Contains(item.Id);
            }));

            // Only a null folder response reaches this throw. An empty basket yields an empty list
            // instead.
            if (ebObjects == null)
            {
                throw new Exception($"Couldn't retrieve data for objects {eBObjectType}");
            }

            return ProcessEbObjectsFromBasket(ebObjects, eBObjectType);

        }

        /// <summary>
        /// Builds the pick-list filter and queries the SDK collection for the class directly,
        /// without the access check that GetEbObjectsAsync performs. A null response raises an
        /// exception, while an empty one maps to an empty list in the server's order by code.
        /// </summary>
        public virtual async Task<ICollection<EbObjectModel>> GetAvailableEbObjectsAsync(EbObjectClassType eBObjectType, 
                                            string filterString, 
                                            ICollection<int> existingIds, 
                                            uint topCount, 
                                            uint page)
        {
            var ebObjects = await GetAvailableEbObjectsRawAsync(eBObjectType,
                                                       ConstructFilterExpression(eBObjectType, filterString, existingIds), 
                                                       topCount, 
                                                       page).ConfigureAwait(false);

            if (ebObjects == null)
            {
                throw new Exception($"Couldn't retrieve data for objects {eBObjectType}");
            }

            return ProcessEbObjects(ebObjects, eBObjectType);
    
        }

        /// <summary>
        /// Resolves a known set of ids and returns the found objects first, in query order, then a
        /// NotFound placeholder with a message for each id the query did not return. Example: for
        /// ids 4 and 9 with only 9 returned, the result is the model for 9 followed by a
        /// placeholder for 4. When access is refused, GetEbObjectsRawAsync returns an empty list,
        /// so every id becomes a placeholder. Duplicate ids collapse to one found model, because
        /// matching is by membership.
        /// </summary>
        public virtual async Task<ICollection<EbObjectModel>> GetEbObjectsAsync(EbObjectClassType eBObjectType, IEnumerable<int> ids)
        {
            var existingIds = new List<string>();
            // Ids are compared as strings inside the filter expression. topCount equals the number
            // of ids and page is 0, so a single page is large enough for every requested object.
            var ebObjects = await GetEbObjectsRawAsync(eBObjectType,
                                                       o => ids.Select(id => id.ToString()).Contains(o.Id.ToString()),
                                                      (uint)ids.Count(),
                                                      0).ConfigureAwait(false);
            
            if (ebObjects != null)
            {
                existingIds = ebObjects.Select(ebObject => ebObject.Id.ToString()).ToList();
            }
            
            var unknownObjects = ids.Where(id => !existingIds.Contains(id.ToString())).Select(id => new EbObjectModel
            {
                Id = id.ToString(),
                ClassTypeName = eBObjectType,
                NotFound = true,
                ErrorDescription = $"AssetWise {eBObjectType} with id={id} was not found. It was removed or you have no sufficient privileges to view it."
            });

            return ebObjects != null ? ProcessEbObjects(ebObjects, eBObjectType).Concat(unknownObjects).ToList() : unknownObjects.ToList();
        }

        // The filter of the pick list: objects not yet chosen whose code or name holds the text typed, in the forms the
        // WSG filter supports (notin, like).
        private static Expression<Func<Eb.Client.Objects.BaseObject, bool>> ConstructFilterExpression(EbObjectClassType eBObjectType, string filterString, ICollection<int> existingIds)
        {
            // A null exclusion list becomes an empty one, so NotIn always receives a list. ToList
            // makes a new list, so the expression captures that copy rather than the caller's
            // collection.
            var excludedIds = (existingIds ?? new List<int>()).ToList();
            if (string.IsNullOrEmpty(filterString))
            {
                return o => WSGSharp.Filter.NotIn(o.Id, excludedIds);
            }

            // Percent signs on both sides let the like test match the text anywhere in the code or
            // name; for example, "abc" becomes "%abc%".
            var pattern = "%" + filterString + "%";
            return o => WSGSharp.Filter.NotIn(o.Id, excludedIds) && (WSGSharp.Filter.Like(o.Code, pattern) || WSGSharp.Filter.Like(o.Name, pattern));
        }

        /// <summary>
        /// Checks repository access before querying. When access is refused or the check fails, it
        /// returns an empty list, so callers see no objects rather than an exception.
        /// </summary>
        private async Task<IEnumerable<Eb.Client.Objects.BaseObject>> GetEbObjectsRawAsync(EbObjectClassType eBObjectType,
                                                                         Expression<Func<Eb.Client.Objects.BaseObject, bool>> filter,
                                                                         uint topCount,
                                                                         uint page)
        {
            var canAccess = await CanAccessEbRepositoryAsync().ConfigureAwait(false);
            if (!canAccess)
            {
                return new List<Eb.Client.Objects.BaseObject>();
            }

            return await GetAvailableEbObjectsRawAsync(eBObjectType, filter, topCount, page).ConfigureAwait(false);
        }

        /// <summary>
        /// Dispatches to the SDK collection for the class type and orders the results by Code. It
        /// skips page × topCount items and takes topCount; for example, page 2 with topCount 25
        /// skips 50 and returns up to 25. Unknown and any other type throw NotImplementedException.
        /// </summary>
        private async Task<IEnumerable<Eb.Client.Objects.BaseObject>> GetAvailableEbObjectsRawAsync(EbObjectClassType eBObjectType,
                                            Expression<Func<Eb.Client.Objects.BaseObject, bool>> filter,
                                            uint topCount,
                                            uint page)
        {

            switch (eBObjectType)
            {
                case EbObjectClassType.Document:
                    // The same filter body and parameters are rewrapped as a predicate over the
                    // collection's own type. The parameter stays typed as the base object, which
                    // Expression.Lambda accepts because a Document is assignable to it.
                    return await m_ebClient.Documents.GetAsync(Expression.Lambda<Func<Eb.Client.Objects.Document, bool>>(filter.Body, filter.Parameters),
                                                                orderbyExpression: x => x.OrderBy(document => document.Code),
                                                                skipCount: (uint)(page * topCount),
                                                                topCount: topCount).ConfigureAwait(false);
                case EbObjectClassType.Location:
                    return await m_ebClient.Locations.GetAsync(Expression.Lambda<Func<Eb.Client.Objects.Location, bool>>(filter.Body, filter.Parameters),
                                                                orderbyExpression: x => x.OrderBy(location => location.Code),
                                                                skipCount: (uint)(page * topCount),
                                                                topCount: topCount).ConfigureAwait(false);
                case EbObjectClassType.Tag:
                    return await m_ebClient.Tags.GetAsync(Expression.Lambda<Func<Eb.Client.Objects.Tag, bool>>(filter.Body, filter.Parameters),
                                                            orderbyExpression: x => x.OrderBy(tag => tag.Code),
                                                            skipCount: (uint)(page * topCount),
                                                            topCount: topCount).ConfigureAwait(false);

                case EbObjectClassType.Project:
                    return await m_ebClient.eBProjects.GetAsync(Expression.Lambda<Func<Eb.Client.Objects.eBProject, bool>>(filter.Body, filter.Parameters),
                                                                    orderbyExpression: x => x.OrderBy(project => project.Code),
                                                                    skipCount: (uint)(page * topCount),
                                                                    topCount: topCount).ConfigureAwait(false);

                default: throw new NotImplementedException("eB class is not supported");
            }
        }

        /// <summary>
        /// Any exception from the SDK access check is logged, first as a short message and then as
        /// the full exception text, and is reported as no access.
        /// </summary>
        private async Task<bool> CanAccessEbRepositoryAsync()
        {
            try
            {
                return await m_ebClient.CanAccessAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                m_logScope?.Log("An error has occured while checking user access to AssetWise repository.");
                m_logScope?.Log($"{ex.ToString()}");

                return false;
            }
        }

        /// <summary>
        /// Builds the link for one object. In classic portal mode it is an Object.aspx query on the
        /// portal URL, built from the id and the mapped class number; otherwise it is
        /// prefix/className/id, so prefix P, class C and id 42 give "P/C/42". Both string arguments
        /// are validated first, so an empty class name throws even in classic mode.
        /// </summary>
        private string CreateEbObjectToEbRepositoryUrl(string ebRepositoryUrlPrefix, string ebObjectClassName, int ebObjectId, EbObjectClassType objectClassType)
        {
            if (string.IsNullOrEmpty(ebRepositoryUrlPrefix))
            {
                throw new ArgumentException("eB Repositoy url prefix is not valid");
            }

            if (string.IsNullOrEmpty(ebObjectClassName))
            {
                throw new ArgumentException("eB object class name is not valid");
            }

            return m_configuration.IsPortalClassic
                ? $"{m_configuration.PortalURL}/Framework/Object.aspx?o={ebObjectId}&t={s_eBObjectClassMapper[objectClassType]}&i=view"
                : $"{ebRepositoryUrlPrefix}/{ebObjectClassName}/{ebObjectId}";
        }

        /// <summary>
        /// Builds the new-portal route for a class type from the portal URL, the repository name
        /// and the lowercased type name. For example, Tag gives a route ending in /eB/tag, and
        /// Location and Project get an extra schema segment. It throws when either the portal URL
        /// or the repository name is missing. Callers build the prefix once before mapping, so the
        /// throw also happens in classic mode and for an empty result.
        /// </summary>
        private string CreateEbRepositoryUrlPrefix(EbObjectClassType eBObjectType)
        {
            if (string.IsNullOrEmpty(m_configuration.PortalURL))
            {
                throw new ArgumentException("eB portal url is not valid");
            }

            var repositoryName = GetGatewayRepository(m_configuration);

            if (string.IsNullOrEmpty(repositoryName))
            {
                throw new ArgumentException("eB gateway url is not valid");
            }

            var ebRepositoryUrlPrefix = $"{m_configuration.PortalURL}/#/repository/{repositoryName}?route=/eB/{eBObjectType.ToString().ToLower()}";
            if (eBObjectType == EbObjectClassType.Location || eBObjectType == EbObjectClassType.Project)
            {
                ebRepositoryUrlPrefix += "/EB_ECPLUGIN_SCHEMA";
            }

            return ebRepositoryUrlPrefix;
        }

        /// <summary>
        /// Turns SDK objects into models in input order. Each known type is pattern-matched to its
        /// concrete SDK class, and a mismatch throws InvalidCastException. Documents become
        /// EbDocumentModel with revision, state and approval status, and the other types become
        /// plain EbObjectModel. Each model's class name and link come from that object's entity
        /// metadata.
        /// </summary>
        private ICollection<EbObjectModel> ProcessEbObjects(IEnumerable<Eb.Client.Objects.BaseObject> ebObjects, EbObjectClassType eBObjectType)
        {
            var ebObjectsModelLis = new List<EbObjectModel>();

            // The prefix is built once and shared by every object in the loop.
            var urlPrefix = CreateEbRepositoryUrlPrefix(eBObjectType);
            foreach (var ebObject in ebObjects)
            {
                WSGSharp.IWsgEntity wsgEntity = ebObject;

                switch (eBObjectType)
                {
                    case EbObjectClassType.Tag:
                        {
                            if (!(ebObject is Eb.Client.Objects.Tag eBTag))
                            {
                                throw new InvalidCastException("Specified cast is not valid. Cannot cast from object type to eBTag type.");
                            }

                            ebObjectsModelLis.Add(new EbObjectModel()
                            {
                                Id = Convert.ToString(eBTag.Id),
                                Code = Convert.ToString(eBTag.Code),
                                Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBTag.Id, eBObjectType),
                                DisplayName = eBTag.Name,
                                ClassName = wsgEntity.Metadata.ClassName,
                                ClassTypeName = eBObjectType,
                                NotFound = false
                            });
                            break;
                        }
                    case EbObjectClassType.Document:
                        {
                            if (!(ebObject is Eb.Client.Objects.Document eBDocument))
                            {
                                throw new InvalidCastException("Specified cast is not valid. Cannot cast from object type to eBDocument type.");
                            }

                            ebObjectsModelLis.Add(new EbDocumentModel()
                            {
                                Id = Convert.ToString(eBDocument.Id),
                                Revision = eBDocument.Revision,
                                State = eBDocument.State,
                                ApprovalStatus = eBDocument.ApprovalStatus,
                                Code = Convert.ToString(eBDocument.Code),
                                Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBDocument.Id, eBObjectType),
                                DisplayName = eBDocument.Name,
                                ClassName = wsgEntity.Metadata.ClassName,
                                ClassTypeName = eBObjectType,
                                NotFound = false
                            });
                            break;
                        }
                    case EbObjectClassType.Project:
                        {
                            if (!(ebObject is Eb.Client.Objects.eBProject eBProject))
                            {
                                throw new InvalidCastException("Specified cast is not valid. Cannot cast from object type to eBProject type.");
                            }

                            ebObjectsModelLis.Add(new EbObjectModel()
                            {
                                Id = Convert.ToString(eBProject.Id),
                                Code = Convert.ToString(eBProject.Code),
                                Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBProject.Id, eBObjectType),
                                DisplayName = eBProject.Name,
                                ClassName = wsgEntity.Metadata.ClassName,
                                ClassTypeName = eBObjectType,
                                NotFound = false
                            });
                            break;
                        }
                    case EbObjectClassType.Location:
                        {
                            if (!(ebObject is Eb.Client.Objects.Location eBLocation))
                            {
                                throw new InvalidCastException("Specified cast is not valid. Cannot cast from object type to eBLocation type.");
                            }

                            ebObjectsModelLis.Add(new EbObjectModel()
                            {
                                Id = Convert.ToString(eBLocation.Id),
                                Code = Convert.ToString(eBLocation.Code),
                                Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBLocation.Id, eBObjectType),
                                DisplayName = eBLocation.Name,
                                ClassName = wsgEntity.Metadata.ClassName,
                                ClassTypeName = eBObjectType,
                                NotFound = false
                            });
                            
                            break;
                        }
                    default:
                        {
                            ebObjectsModelLis.Add(new EbObjectModel()
                            {
                                Id = Convert.ToString(ebObject.Id),
                                Code = Convert.ToString(ebObject.Code),
                                Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, ebObject.Id, eBObjectType),
                                DisplayName = ebObject.Name,
                                ClassName = wsgEntity.Metadata.ClassName,
                                ClassTypeName = eBObjectType,
                                NotFound = false
                            });
                            break;
                        }
                }
               
            }

            return ebObjectsModelLis;
        }

        /// <summary>
        /// Maps basket items, which carry only Id, Code and Name, so document models get empty
        /// revision, state and approval status. Unlike ProcessEbObjects, it makes no per-type cast
        /// check, and it sorts the whole result by Code in memory.
        /// </summary>
        private ICollection<EbObjectModel> ProcessEbObjectsFromBasket(IEnumerable<Eb.Client.Objects.BaseObject> ebObjects, EbObjectClassType eBObjectType)
        {
            var urlPrefix = CreateEbRepositoryUrlPrefix(eBObjectType);

            return (eBObjectType == EbObjectClassType.Document
                ? ebObjects.Select(o =>
                {
                    WSGSharp.IWsgEntity wsgEntity = o;
                    return new EbDocumentModel
                    {
                        Id = Convert.ToString(o.Id),
                        Revision = string.Empty,
                        State = string.Empty,
                        ApprovalStatus = string.Empty,
                        Code = Convert.ToString(o.Code),
                        Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, o.Id, eBObjectType),
                        DisplayName = o.Name,
                        ClassName = wsgEntity.Metadata.ClassName,
                        ClassTypeName = eBObjectType,
                        NotFound = false
                    };
                }).Cast<EbObjectModel>()
                : ebObjects.Select(o =>
                {
                    WSGSharp.IWsgEntity wsgEntity = o;
                    return new EbObjectModel
                    {
                        Id = Convert.ToString(o.Id),
                        Code = Convert.ToString(o.Code),
                        Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, o.Id, eBObjectType),
                        DisplayName = o.Name,
                        ClassName = wsgEntity.Metadata.ClassName,
                        ClassTypeName = eBObjectType,
                        NotFound = false
                    };
                }))
                .OrderBy(x => x.Code)
                .ToList();
        }

        /// <summary>
        /// The connection counts as configured only when both the gateway URL and the portal URL
        /// have a value. The two URL helpers below return null otherwise.
        /// </summary>
        private static bool IsAssetWiseConnected(AssetWiseConfiguration configuration)
        {
            return configuration.GatewayURL.HasValue() && configuration.PortalURL.HasValue();
        }

        /// <summary>
        /// Returns the last path segment of the gateway URL with its slashes removed. For example,
        /// segments "/", "a/", "Repositories/", "r" give "r".
        /// </summary>
        private static string GetGatewayRepository(AssetWiseConfiguration configuration)
        {
            if (!IsAssetWiseConnected(configuration))
            {
                return null;
            }

            var uri = new Uri(configuration.GatewayURL);

            return uri.Segments.LastOrDefault()?.Replace("/", "");
        }

        private static string GetGatewayRootURL(AssetWiseConfiguration configuration)
        {
            if (!IsAssetWiseConnected(configuration))
            {
                return null;
            }

            var uri = new Uri(configuration.GatewayURL);
            var rootUrl = $"{uri.Scheme}://{uri.Authority}";
            for (int i = 0; i < uri.Segments.Length; i++)
            {
                if (i + 1 < uri.Segments.Length && string.Compare(uri.Segments[i + 1], "Repositories/", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    break;
                }

                rootUrl += uri.Segments[i];
            }

            return rootUrl;
        }

        /// <summary>
        /// Chooses the implementation from the repository name. An empty name throws with the
        /// missing-configuration resource message. Exactly "MOCK_DATA_PWE", matched
        /// case-sensitively, gives the mock client, which has no log scope, and any other name
        /// gives the real client.
        /// </summary>
        public static EbClient CreateInstance(AssetWiseConfiguration settings, ILogContext logScope)
        {
            var repositoryName = settings.GatewayRepository();
            if (string.IsNullOrEmpty(repositoryName))
            {
                throw new InvalidOperationException(Properties.Resources.Error_MissingAssetwiseConfig);
            }

            if ("MOCK_DATA_PWE" == repositoryName)
            {
                return new EbClientMockData(settings);
            }

            return new EbClient(settings, logScope);
        }
    }
}
