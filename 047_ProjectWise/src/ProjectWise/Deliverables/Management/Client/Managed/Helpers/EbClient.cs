/*
 * Wraps the AssetWise (eB) gateway client and turns the repository objects it returns into
 * EbObjectModel records carrying an id, code, display name, class name and a browser URL. Objects
 * can come from three places: the user's basket folders, a paged name search, or an explicit list
 * of ids. All three feed ProcessEbObjects or ProcessEbObjectsFromBasket, which build URLs through
 * CreateEbRepositoryUrlPrefix and CreateEbObjectToEbRepositoryUrl. The only shared state is the
 * gateway client created in the constructor. CreateInstance chooses between this class and the
 * mock subclass from the configured repository name, and the public fetch methods are virtual so
 * that subclass can return its own data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BTSTypes.Operations;
using Eb.Client;
using Eb.Client.Objects;
using Eb.Client.Search;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using WSGSharp;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Public fetch methods are virtual and the constructor is protected, so instances come from
    /// CreateInstance or from a subclass that overrides the fetch methods.
    /// </summary>
    public class EbClient
    {
        /// <summary>
        /// Gateway connection used by every fetch method; it stays null when the constructor is
        /// called with initializeClient false.
        /// </summary>
        private readonly global::Eb.Client.EbClient m_ebClient;

        /// <summary>
        /// Maps each object type to the number placed in the t= query parameter of classic-portal
        /// object URLs; a type missing from this map makes the indexer throw KeyNotFoundException.
        /// </summary>
        private static readonly Dictionary<EbObjectClassType, int> s_eBObjectClassMapper =
            new Dictionary<EbObjectClassType, int>()
            {
                { EbObjectClassType.Unknown, 0 },
                { EbObjectClassType.Document, 3 },
                { EbObjectClassType.Location, 12 },
                { EbObjectClassType.Project, 9 },
                { EbObjectClassType.Tag, 212 }
            };

        /// <summary>
        /// Builds the gateway client from the configured root URL and repository, authenticating
        /// each request through a bootstrap-token header provider bound to the same URI.
        /// </summary>
        protected EbClient(AssetWiseConfiguration eBStorageSettings, bool initializeClient = true)
        {
            // Passing false skips all connection setup, so a subclass can exist without a gateway
            // URL, but any base fetch method would then run against a null client.
            if (!initializeClient)
                return;

            Uri eBRepositoryUri = new Uri(eBStorageSettings.GatewayRootURL());
            m_ebClient = new global::Eb.Client.EbClient(eBRepositoryUri, eBStorageSettings.GatewayRepository())
            {
                AuthenticationHeaderValueProvider = new BootstrapTokenAuthenticationHeaderValueProvider(eBRepositoryUri)
            };
        }

        /// <summary>
        /// Lists basket items of the requested type that are not already in existingIds;
        /// filterString, topCount and page are accepted but not used on this path.
        /// </summary>
        public virtual async Task<ICollection<EbObjectModel>> GetAvailableEbObjectsFromBasketAsync(AssetWiseConfiguration eBStorageSettings, EbObjectClassType eBObjectType,
            string filterString, ICollection<int> existingIds, uint topCount, uint page)
        {
            // Fetches every basket folder together with its items in one request, so the type and
            // id filtering below runs locally.
            var folders = await m_ebClient.BasketFolders.GetAsync(x => new { x, x.AllItemsInFolder }).ConfigureAwait(false);
            // A null exclusion list is replaced by an empty array so the Contains check below can
            // run unguarded.
            if (existingIds == null)
                existingIds = new int[0];
            var allItems = folders.SelectMany(f => f.AllItemsInFolder.Where(item => {
                IWsgEntity entity = item;
                if (entity == null) return false;
                // The item's type is read from its metadata class name rather than its CLR type: a
                // name with at least three underscore-separated parts yields its second part, so a
                // name such as "X_Tag_Y" gives "Tag".
                var classParts = entity.Metadata.ClassName.Split('_');
                if (classParts.Length < 3) return false;
                var className = classParts[1];
                // Parsing ignores case, and any name whose middle part is not an EbObjectClassType
                // value is dropped.
                if (Enum.TryParse(className, ignoreCase: true, out EbObjectClassType objType))
                    return objType == eBObjectType && !existingIds.Contains(item.Id);
                return false;
            }));
            // Non-document items are mapped straight from basket data and sorted by Code, without
            // another request.
            if (eBObjectType != EbObjectClassType.Document)
                return ProcessEbObjectsFromBasket(allItems, eBObjectType, eBStorageSettings);

            // Documents are fetched again by id so the models carry Revision, State and
            // ApprovalStatus; the result keeps the server order plus any not-found placeholders,
            // and is not re-sorted.
            var items = await GetEbObjectsAsync(eBStorageSettings, eBObjectType, allItems.Select(x => x.Id)).ConfigureAwait(false);
            return items;
        }

        /// <summary>
        /// Runs a paged, case-insensitive "name contains filterString" search on the server for one
        /// object type, ordered by Code, then drops results whose ids are in existingIds.
        /// </summary>
        public virtual async Task<ICollection<EbObjectModel>> GetAvailableEbObjectsAsync(AssetWiseConfiguration eBStorageSettings, EbObjectClassType eBObjectType,
            string filterString, ICollection<int> existingIds, uint topCount, uint page)
        {
            // Stays empty for types without a case below, such as Unknown, so the method returns
            // an empty list rather than null.
            var ebModels = new List<EbObjectModel>();

            switch (eBObjectType)
            {
                case EbObjectClassType.Tag:
                    {
                        // The filter condition is turned into a query expression over the
                        // parameter named "x", matching the lambda parameter names used in the
                        // call below.
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Name", filterString,
                                      FilterOperators.Contains, CaseSensitivity.IgnoreCaseSensitive);

                        // Paging happens on the server with topCount as the page size and page - 1
                        // as the page index, so a caller's page 1 is sent as 0.
                        IEnumerable<Tag> matchingItems =
                            await m_ebClient.Tags.GetAsync(
                                    (x) => new { x },
                                    (x) => fc.ConvertFilterConditionToExpression<Tag>("x"),
                                    (x) => x.OrderBy(o => o.Code),
                                    topCount, page -1).ConfigureAwait(false);

                        // The exclusion runs after the server has paged the results, so a returned
                        // page can hold fewer than topCount items.
                        matchingItems = matchingItems.Where(x => !existingIds.Contains(x.Id)).ToList();
                        ebModels = ProcessEbObjects(matchingItems, eBObjectType, eBStorageSettings).ToList();
                    }
                    break;
                case EbObjectClassType.Document:
                    {
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Name", filterString,
                                      FilterOperators.Contains, CaseSensitivity.IgnoreCaseSensitive);
                        // Besides the basic fields, the document projection lists Revision, State
                        // and ApprovalStatus, which ProcessEbObjects copies into the
                        // EbDocumentModel it builds for documents.
                        IEnumerable<Document> matchingItems =
                            await m_ebClient.Documents.GetAsync((x) => new
                                {
                                    x,
                                    x.Id,
                                    x.Revision,
                                    x.State,
                                    x.ApprovalStatus,
                                    x.Code,
                                    x.Name,
                                },
                                 (x) => fc.ConvertFilterConditionToExpression<Document>("x"),
                                (x) => x.OrderBy(o => o.Code),
                                topCount, page -1).ConfigureAwait(false);

                        //Filter out the ones already in the taglist
                        matchingItems = matchingItems.Where(x => !existingIds.Contains(x.Id)).ToList();
                        //Map the results to separate domain objects. This way we decouple the plugin from the repository.
                        ebModels = ProcessEbObjects(matchingItems, eBObjectType, eBStorageSettings).ToList();
                    }
                    break;
                case EbObjectClassType.Project:
                    {
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Name", filterString,
                                      FilterOperators.Contains, CaseSensitivity.IgnoreCaseSensitive);

                        // Unlike the other cases, the break sits inside this block; the control
                        // flow is the same.
                        IEnumerable<eBProject> matchingItems =
                        await m_ebClient
                                .Projects
                                .GetAsync((x) => new
                                        {
                                            x,
                                            x.Id,
                                            x.Code,
                                            x.Name
                                        },
                                        (x) => fc.ConvertFilterConditionToExpression<eBProject>("x"),
                                        (x) => x.OrderBy(o => o.Code),
                                        topCount, page - 1).ConfigureAwait(false);

                        //Filter out the ones already in the taglist
                        matchingItems = matchingItems.Where(x => !existingIds.Contains(x.Id)).ToList();
                        //Map the results to separate domain objects. This way we decouple the plugin from the repository.
                        ebModels = ProcessEbObjects(matchingItems, eBObjectType, eBStorageSettings).ToList();

                       break;
                    }
                case EbObjectClassType.Location:
                    {
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Name", filterString,
                                      FilterOperators.Contains, CaseSensitivity.IgnoreCaseSensitive);

                        IEnumerable<Location> matchingItems =
                            await m_ebClient.Locations.GetAsync((x) => new
                                    {
                                        x,
                                        x.Id,
                                        x.Code,
                                        x.Name,
                                    },
                                     (x) => fc.ConvertFilterConditionToExpression<Location>("x"),
                                     (x) => x.OrderBy(o => o.Code),
                                     topCount, page - 1).ConfigureAwait(false);

                        //Filter out the ones already in the taglist
                        matchingItems = matchingItems.Where(x => !existingIds.Contains(x.Id)).ToList();
                        //Map the results to separate domain objects. This way we decouple the plugin from the repository.
                        ebModels = ProcessEbObjects(matchingItems, eBObjectType, eBStorageSettings).ToList();
                    }
                    // Only Tag, Document, Project and Location are handled; any other type leaves
                    // ebModels empty.
                    break;
            }

            // The list always contains mapped models, never a null.
            return ebModels;
        }

        // this virtual methods allows mocking the Eb System and returning mock data through UI
        public virtual async Task<ICollection<EbObjectModel>> GetEbObjectsAsync(AssetWiseConfiguration eBStorageSettings, EbObjectClassType eBObjectType, IEnumerable<int> ids)
        {
            // Typed as the common base so one mapping call after the switch serves all four
            // repository collections.
            IEnumerable<BaseObject> matchingItems;

            switch (eBObjectType)
            {
                case EbObjectClassType.Tag:
                    {
                        // Builds an Id IN (ids) filter, so a single request returns every
                        // requested object of this type.
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Id", ids, FilterOperators.In);

                        matchingItems =
                            await m_ebClient.Tags.GetAsync(
                                    (x) => new { x.Id, x.Code, x.Name }, (x) => fc.ConvertFilterConditionToExpression<Tag>("x"))
                                .ConfigureAwait(false);
                    }
                    break;
                case EbObjectClassType.Document:
                    {
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Id", ids, FilterOperators.In);

                        matchingItems =
                            await m_ebClient.Documents.GetAsync(
                                    (x) => new { x.Id, x.Revision, x.State, x.ApprovalStatus, x.Code, x.Name },
                                    (x) => fc.ConvertFilterConditionToExpression<Document>("x")).
                                ConfigureAwait(false);
                    }
                    break;
                case EbObjectClassType.Location:
                    {
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Id", ids, FilterOperators.In);
                        matchingItems =
                            await m_ebClient.Locations.GetAsync((x) => new { x.Id, x.Code, x.Name },
                                    (x) => fc.ConvertFilterConditionToExpression<Location>("x"))
                                .ConfigureAwait(false);
                    }
                    break;
                case EbObjectClassType.Project:
                    {
                        FilterCondition fc = FilterCondition.CreateSimpleFilterCondition("Id", ids, FilterOperators.In);
                        matchingItems = await m_ebClient.Projects.GetAsync((x) => new { x.Id, x.Code, x.Name },
                             (x) => fc.ConvertFilterConditionToExpression<eBProject>("x"))
                            .ConfigureAwait(false);
                    }
                    break;
                default:
                    // For an unhandled type the method returns null rather than an empty list, and
                    // no placeholders are produced.
                    return null;
            }

            //Map the results to separate domain objects. This way we decouple the plugin from the repository.
            List<EbObjectModel> ebModels = ProcessEbObjects(matchingItems, eBObjectType, eBStorageSettings).ToList();

            // Model ids are strings, so the requested integer ids are compared as strings below.
            var existingIds = ebModels.Select(x => x.Id).ToList();
            // For example, if ids is {5, 7} and the server returns only object 5, missingIds
            // yields 7, and a placeholder with Id "7" and NotFound true is appended after the
            // found models.
            IEnumerable<int> missingIds = ids.Where(id => !existingIds.Contains(id.ToString()));
            // Placeholders carry only the id, type, NotFound flag and a readable error text; Code,
            // Url and DisplayName are left unset.
            ebModels.AddRange(missingIds.Select(id => new EbObjectModel()
            {
                Id = id.ToString(),
                ClassTypeName = eBObjectType,
                NotFound = true,
                ErrorDescription = string.Format("AssetWise {0} with id={1} was not found. It was removed or you have no sufficient privileges to view it.", eBObjectType, id)
            }));

            return ebModels;
        }

        /// <summary>
        /// Builds the part of the web-portal URL shared by every object of one type; it throws
        /// before building anything if the settings, portal URL or gateway repository is missing.
        /// </summary>
        private string CreateEbRepositoryUrlPrefix(AssetWiseConfiguration eBStorageSettings, EbObjectClassType eBObjectType)
        {
            if (eBStorageSettings == null)
                throw new ArgumentNullException(nameof(eBStorageSettings));

            // Verify the configured portal URL
            if (string.IsNullOrEmpty(eBStorageSettings.PortalURL))
                throw new ArgumentException("eB portal url is not valid");

            // Verify the configured repository
            if (string.IsNullOrEmpty(eBStorageSettings.GatewayRepository()))
                throw new ArgumentException("eB gateway url is not valid");

            // With portal P and repository R, a Tag gives "P/#/repository/R?route=/eB/tag", using
            // the enum name in lower case.
            var eBRespositoryUrl = string.Format("{0}/#/repository/{1}?route=/eB/{2}",
                eBStorageSettings.PortalURL, eBStorageSettings.GatewayRepository(), eBObjectType.ToString().ToLower());
            // Logic exclusively applied for Projects and Locations
            if (eBObjectType == EbObjectClassType.Location || eBObjectType == EbObjectClassType.Project)
                eBRespositoryUrl = $"{eBRespositoryUrl}/EB_ECPLUGIN_SCHEMA";
            return eBRespositoryUrl;
        }

        /// <summary>
        /// Produces the link for a single object; the prefix and class name are checked even when
        /// the classic-portal form ignores them.
        /// </summary>
        private string CreateEbObjectToEbRepositoryUrl(string ebRepositoryUrlPrefix, string ebObjectClassName, int ebObjectId, AssetWiseConfiguration assetWiseConfiguration, EbObjectClassType objectClassType)
        {
            if (string.IsNullOrEmpty(ebRepositoryUrlPrefix))
                throw new ArgumentException("eB Repository url prefix is not valid");

            if (string.IsNullOrEmpty(ebObjectClassName))
                throw new ArgumentException("eB object class name is not valid");

            // The classic portal uses the Object.aspx page with the object id, the type number
            // from s_eBObjectClassMapper and a view flag; otherwise the id is appended after the
            // prefix and class name, as in "<prefix>/<className>/42".
            return assetWiseConfiguration.IsPortalClassic ?
                $"{assetWiseConfiguration.PortalURL}/Framework/Object.aspx?o={ebObjectId}&t={s_eBObjectClassMapper[objectClassType]}&i=view"
                : $"{ebRepositoryUrlPrefix}/{ebObjectClassName}/{ebObjectId}";
        }

        /// <summary>
        /// Maps fetched repository objects to models, checking that each object has the CLR type
        /// expected for eBObjectType and throwing EBInvalidCastException when it does not.
        /// </summary>
        private ICollection<EbObjectModel> ProcessEbObjects(IEnumerable<BaseObject> ebObjects, EbObjectClassType eBObjectType, AssetWiseConfiguration eBStorageSettings)
        {
            List<EbObjectModel> items = new List<EbObjectModel>();
            // The prefix is computed once before the loop, so bad settings throw even when there
            // are no objects to map.
            string urlPrefix = CreateEbRepositoryUrlPrefix(eBStorageSettings, eBObjectType);
            foreach (BaseObject obj in ebObjects)
            {
                // The metadata class name read through this interface is stored in ClassName and
                // used to build the object's URL.
                var wsgEntity = obj as IWsgEntity;
                switch (eBObjectType)
                {
                    case EbObjectClassType.Tag:
                        var eBTag = obj as Tag;
                        if (eBTag == null)
                            throw new EBInvalidCastException("eBTag");

                        items.Add(new EbObjectModel()
                        {
                            Id = Convert.ToString(eBTag.Id),
                            Code = Convert.ToString(eBTag.Code),
                            Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBTag.Id, eBStorageSettings, eBObjectType),
                            DisplayName = eBTag.Name,
                            ClassName = wsgEntity.Metadata.ClassName,
                            ClassTypeName = eBObjectType,
                            NotFound = false
                        });
                        break;
                    case EbObjectClassType.Document:
                        {
                            var eBDocument = obj as Eb.Client.Objects.Document;
                            if (eBDocument == null)
                                throw new EBInvalidCastException("eBDocument");

                            // Documents become EbDocumentModel, the model type that also holds
                            // revision, state and approval status, but they are still returned in
                            // the EbObjectModel list.
                            items.Add(new EbDocumentModel()
                            {
                                Id = Convert.ToString(eBDocument.Id),
                                Revision = eBDocument.Revision,
                                State = eBDocument.State,
                                ApprovalStatus = eBDocument.ApprovalStatus,
                                Code = Convert.ToString(eBDocument.Code),
                                Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBDocument.Id, eBStorageSettings, eBObjectType),
                                DisplayName = eBDocument.Name,
                                ClassName = wsgEntity.Metadata.ClassName,
                                ClassTypeName = eBObjectType,
                                NotFound = false
                            });
                        }
                        break;
                    case EbObjectClassType.Project:
                        var eBProject = obj as eBProject;
                        if (eBProject == null)
                            throw new EBInvalidCastException("eBProject");

                        items.Add(new EbObjectModel()
                        {
                            Id = Convert.ToString(eBProject.Id),
                            Code = Convert.ToString(eBProject.Code),
                            Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBProject.Id, eBStorageSettings, eBObjectType),
                            DisplayName = eBProject.Name,
                            ClassName = wsgEntity.Metadata.ClassName,
                            ClassTypeName = eBObjectType,
                            NotFound = false
                        });

                        break;
                    case EbObjectClassType.Location:
                        var eBLocation = obj as Location;
                        if (eBLocation == null)
                            throw new EBInvalidCastException("eBLocation");

                        items.Add(new EbObjectModel()
                        {
                            Id = Convert.ToString(eBLocation.Id),
                            Code = Convert.ToString(eBLocation.Code),
                            Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, eBLocation.Id, eBStorageSettings, eBObjectType),
                            DisplayName = eBLocation.Name,
                            ClassName = wsgEntity.Metadata.ClassName,
                            ClassTypeName = eBObjectType,
                            NotFound = false
                        });
                        break;

                    // Other types are mapped from the base-class fields only, without a type
                    // check.
                    default:
                        items.Add(new EbObjectModel()
                        {
                            Id = Convert.ToString(obj.Id),
                            Code = Convert.ToString(obj.Code),
                            Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, obj.Id, eBStorageSettings, eBObjectType),
                            DisplayName = obj.Name,
                            ClassName = wsgEntity.Metadata.ClassName,
                            ClassTypeName = eBObjectType,
                            NotFound = false
                        });
                        break;
                }
            }

            return items;
        }

        /// <summary>
        /// Maps basket items using only base-class fields; unlike ProcessEbObjects it never checks
        /// CLR types, and it sorts the result by Code.
        /// </summary>
        private ICollection<EbObjectModel> ProcessEbObjectsFromBasket(IEnumerable<BaseObject> ebObjects, EbObjectClassType eBObjectType, AssetWiseConfiguration eBStorageSettings)
        {
            ICollection<EbObjectModel> items;
            string urlPrefix = CreateEbRepositoryUrlPrefix(eBStorageSettings, eBObjectType);
            switch (eBObjectType)
            {
                // Document models built here carry empty Revision, State and ApprovalStatus,
                // because basket items hold only the base fields.
                case EbObjectClassType.Document:
                    items = ebObjects.Select(o => {
                        var wsgEntity = o as IWsgEntity;
                        return new EbDocumentModel()
                        {
                            Id = Convert.ToString(o.Id),
                            Revision = string.Empty,
                            State = string.Empty,
                            ApprovalStatus = string.Empty,
                            Code = Convert.ToString(o.Code),
                            Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, o.Id, eBStorageSettings, eBObjectType),
                            DisplayName = o.Name,
                            ClassName = wsgEntity.Metadata.ClassName,
                            ClassTypeName = eBObjectType,
                            NotFound = false
                        };
                    }).Cast<EbObjectModel>().OrderBy(x => x.Code).ToList();
                    break;

                default:                    
                    items = ebObjects.Select(o => {
                        var wsgEntity = o as IWsgEntity;
                        return new EbObjectModel()
                        {
                            Id = Convert.ToString(o.Id),
                            Code = Convert.ToString(o.Code),
                            Url = CreateEbObjectToEbRepositoryUrl(urlPrefix, wsgEntity.Metadata.ClassName, o.Id, eBStorageSettings, eBObjectType),
                            DisplayName = o.Name,
                            ClassName = wsgEntity.Metadata.ClassName,
                            ClassTypeName = eBObjectType,
                            NotFound = false
                        };
                    }).OrderBy(x => x.Code).ToList();
                    break;
            }

            return items;
        }

        /// <summary>
        /// Factory callers should use instead of the constructor: it requires a configured gateway
        /// repository and picks the implementation from its name.
        /// </summary>
        public static EbClient CreateInstance(AssetWiseConfiguration settings)
        {
            var repository = settings.GatewayRepository();
            // A missing repository is reported as a configuration error before any connection is
            // attempted.
            if (string.IsNullOrEmpty(repository))
                throw new InvalidOperationException(Resources.Error_MissingAssetwiseConfig);

            // This exact repository name switches to the mock-data subclass; any other non-empty
            // name gets a real gateway connection.
            if ("MOCK_DATA_PWE" == repository)
                return new EbClientMockData(settings);
            return new EbClient(settings);
        }
    }
}
