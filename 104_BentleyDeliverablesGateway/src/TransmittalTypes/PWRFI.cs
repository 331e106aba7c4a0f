/*
 * Turns outgoing and incoming BTS RFI models into RFI view objects and supplies the static helpers
 * that build their attributes, value lists, attachments and statuses. The From factories create
 * the concrete outgoing or incoming type and attach only the enabled EB storage settings.
 * CollectCustomAttributes pairs each attribute template with its stored value and passes it to
 * CreatePWRFIAttribute, which parses JSON values, adds impact-assessment rows and, for EB roles,
 * schedules label lookups. Those lookups group object ids by repository, query each repository on
 * the thread pool, and write merged value lists and errors back onto the attribute while the
 * collector waits up to EbLabelTimeout.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using static BTSTypes.Operations;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using BTSTypes;
using static BTSTypes.Project;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ValueListEntry = Bentley.Deliverables.Gateway.TransmittalTypes.ValueListEntry;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    /// <summary>
    /// Abstract RFI view model: subclasses supply the data through the abstract properties, and the
    /// static members convert BTS objects for them.
    /// </summary>
    public abstract class PWRFI : PWPackageBase
    {
        /// <summary>
        /// Set by the From factories after construction to the enabled storages only, or null when
        /// no settings were passed.
        /// </summary>
        public ICollection<EBStorageSettings> EbSettings;

        public abstract RFIStatuses RFIStatus { get; }
        public abstract string         Question { get; }
        public abstract Guid?           ForwardedFrom { get; }

        public abstract DraftTemplateType TemplateType { get; }

        public abstract Guid? TemplateGuid { get; }

        public abstract Guid QuestionID { get; }

        public abstract PackageQuestionPriority QuestionPriority { get; }

        public abstract string FoundBy { get; }

        public abstract DateTime? FoundDate { get; }

        public abstract PWRFIRecipient               MainRecipient       { get; }
        public abstract IEnumerable<PWRFIRecipient>  CCRecipients        { get; }
        public abstract IEnumerable<PWRFIRecipient>  AdvisoryRecipients  { get; }
        public abstract IEnumerable<PWRFIAttachment> Attachments         { get; }
        public abstract IEnumerable<PWRFIResponse>   Responses           { get; }

        public abstract PWTrExternalPerson CreatedBy { get; }
        public abstract DateTime           CreatedDate { get; }

        public abstract PWTrExternalPerson LastModifiedBy { get; }

        public abstract DateTime LastModifiedDate { get; }

        public abstract IEnumerable<PWRFIAttribute> Attributes { get; }

        private const int EB_LABEL_TIMEOUT_MIN = 3;

        /// <summary>
        /// Bounds how long CollectCustomAttributes blocks on the scheduled EB label tasks;
        /// Task.WaitAll with a timeout returns instead of throwing when it elapses.
        /// </summary>
        protected internal static TimeSpan EbLabelTimeout { get; } = TimeSpan.FromMinutes(EB_LABEL_TIMEOUT_MIN);

        protected PWRFI(string bentleyConnectKey, string currentUser)
            : base(bentleyConnectKey, currentUser)
        {
        }

        /// <summary>
        /// Maps each of the three known priorities to its localized resource label; any other enum
        /// value falls through the switch to "?".
        /// </summary>
        public static string ToLabel(PackageQuestionPriority priority)
        {
            switch (priority)
            {
                case PackageQuestionPriority.High:    return Resources.Priority_High;
                case PackageQuestionPriority.Medium:  return Resources.Priority_Medium;
                case PackageQuestionPriority.Low:     return Resources.Priority_Low;
            }

            return "?";
        }

        /// <summary>
        /// Entries come out in High, Medium, Low order, which is the order the value list shows.
        /// </summary>
        internal static IList<ValueListEntry> CreatePriorityAttributeValueList()
        {
            IList<ValueListEntry> result = new List<ValueListEntry>();

            foreach (PackageQuestionPriority p in new[]
                     {PackageQuestionPriority.High, PackageQuestionPriority.Medium, PackageQuestionPriority.Low}
                    )
            {
                // The stored value is the enum's integer as text, so a selected entry round-trips
                // by casting back to the enum; the description reuses ToLabel.
                result.Add(new ValueListEntry { Value = ((Int32)p).ToString(), Description = ToLabel(p)});
            }

            return result;
        }

        /// <summary>
        /// Creates the specified BTS RFI package.
        /// </summary>
        /// <param name="bcKey">The bentley connect key.</param>
        /// <param name="logScope">The log scope.</param>
        /// <param name="package">The BTS package.</param>
        /// <param name="currentUserEmail">The current user email.</param>
        /// <param name="classifications">Available classifications.</param>
        /// <param name="ebStorageSettings">EB repositories configured at the BTS Center.</param>
        /// <param name="isClassificationRequired">Value indicating whether classification is required.</param>
        /// <returns>New <see cref="PWRFI" /> instance.</returns>
        public static PWRFI From(string bcKey, ILogContext logScope, OutgoingRFI package, string currentUserEmail, ICollection<EBStorageSettings> ebStorageSettings, IList<Classification> classifications, bool isClassificationRequired)
        {
            // The object initializer runs after the PWOutgoingRFI constructor, so EbSettings is
            // still unset while that constructor executes.
            return new PWOutgoingRFI(bcKey, logScope, package, currentUserEmail, classifications, isClassificationRequired)
                   {
                       EbSettings = ConvertEbSettings(ebStorageSettings)
                   };
        }

        /// <summary>
        /// Converts the model EB storage properties between internal DB model and user-facing object;
        /// if the collection has no items configured, the result will be <b>null</b>.
        /// </summary>
        /// <param name="ebStorageSettings">The configuration object.</param>
        /// <returns>Configuration to be stored in the package model.</returns>
        internal static EBStorageSettings[] ConvertEbSettings(ICollection<EBStorageSettings> ebStorageSettings)
        {
            // A null collection stays null; a non-null one with no enabled entries gives an empty
            // array, not null.
            if (ebStorageSettings == null)
            {
                return null;
            }
            return (from s in ebStorageSettings where s.IsEnabled select s).ToArray();
        }

        /// <summary>
        /// Creates a value list for a packageAssetWiseId attributes;
        /// in case of an outgoing package creation, the <paramref name="classifications" />
        /// collection contains allowed project classifications;
        /// in case of an incoming package creation, the following parameters hold different values:
        /// - <paramref name="classifications" /> is <b>null</b>;
        /// - <paramref name="currentValue" /> holds the current project classification.
        /// This information is used by the builder for the packageAssetWiseId attribute
        /// to create a configurable value list that allows to provide a value within the project classification set.
        /// </summary>
        /// <param name="classifications">Project classifications</param>
        /// <param name="currentValue">Incoming package classification value</param>
        /// <returns>Value list content.</returns>
        internal static IList<ValueListEntry> CreateClassificationAttributeValueList(ICollection<Classification> classifications, string currentValue = null)
        {
            // The incoming case has no project list: with no current value there is nothing to
            // offer, otherwise the current value becomes the only choice.
            if (classifications == null)
            {
                if (string.IsNullOrEmpty(currentValue))
                {
                    return null;
                }
                classifications = new[] { new Classification { Value = currentValue } };
            }

            // Reduces the classifications to their Value strings and delegates to the array
            // overload, which adds the blank entry.
            return CreateClassificationAttributeValueList(classifications.Select(c => c.Value).ToArray(), currentValue);
        }

        /// <summary>
        /// Creates a value list for a packageAssetWiseId attributes;
        /// in case of an outgoing package creation, the <paramref name="classifications" />
        /// collection contains allowed project classifications;
        /// in case of an incoming package creation, the following parameters hold different values:
        /// - <paramref name="classifications" /> is <b>null</b>;
        /// - <paramref name="currentValue" /> holds the current project classification.
        /// This information is used by the builder for the packageAssetWiseId attribute
        /// to create a configurable value list that allows to provide a value within the project classification set.
        /// </summary>
        /// <param name="classifications">Project classifications</param>
        /// <param name="currentValue">Incoming package classification value</param>
        /// <returns>Value list content.</returns>
        internal static IList<ValueListEntry> CreateClassificationAttributeValueList(string[] classifications, string currentValue = null)
        {
            // A null or empty list gives null, which tells the caller the attribute has no value
            // list.
            if (classifications == null || !classifications.Any())
            {
                return null;
            }

            var result = classifications.Select(v => new ValueListEntry() { Value = v, Description = v }).ToList();
            // A blank first entry lets the user leave the classification unset.
            result.Insert(0, new ValueListEntry { Value = "", Description = "" });
            // The current value is appended only when no entry matches it case-insensitively under
            // the current culture; for example ["A1","B2"] with "c3" becomes ["", "A1", "B2",
            // "c3"], while "a1" adds nothing. In the incoming path the single entry already equals
            // the current value, so the result is ["", value].
            if (!string.IsNullOrEmpty(currentValue) && !result.Any(entry => entry.Value.Equals(currentValue, StringComparison.CurrentCultureIgnoreCase)))
            {
                result.Add(new ValueListEntry { Value = currentValue, Description = currentValue });
            }

            return result;
        }

        /// <summary>
        /// Builds a template entry: the value and both EB arguments are null, so no label lookup is
        /// scheduled, and any impact-assessment rows produced are added to templates as well.
        /// </summary>
        internal static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttributeTemplate> templates, ProjectSetItemAttributeTemplate tpl)
        {
            List<PWRFIAttribute> lst = new List<PWRFIAttribute>();
            CreatePWRFIAttribute(logScope, lst, null, tpl.Name, tpl.DataType, tpl.SequenceNumber, tpl.Id, tpl.PredefinedValues, tpl.IsValueRequired, tpl.IsMultiValue, null, null);

            templates.AddRange(lst.Select(a => a));
        }

        protected static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttribute> attributes, string value, OutgoingPackageItemAttributeTemplate tpl, ICollection<EBStorageSettings> ebStorageSettings, IList<Task> asyncTasks, bool skipHidden = false)
        {
            CreatePWRFIAttribute(logScope, attributes, value, tpl.Name, tpl.DataType, tpl.SequenceNumber, tpl.Id, tpl.PredefinedValues, tpl.IsValueRequired, tpl.IsMultiValue, ebStorageSettings, asyncTasks, skipHidden);
        }

        protected static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttribute> attributes, BTSTypes.Objects.TemplatableProperty attr, BTSTypes.Objects.PropertyTemplate tpl, ICollection<EBStorageSettings> ebStorageSettings, IList<Task> asyncTasks)
        {
            // Property templates carry no template id here, so the attribute receives Guid.Empty.
            CreatePWRFIAttribute(logScope, attributes, attr.Value, tpl.Name, tpl.DataType, tpl.SequenceNumber, Guid.Empty, tpl.PredefinedValues, tpl.IsValueRequired, tpl.IsMultiValue, ebStorageSettings, asyncTasks);
        }

        /// <summary>
        /// Builds one attribute from a template's fields and a stored value and appends it to
        /// attributes. Impact-assessment types also append one row per predefined value, and
        /// EB-role attributes may add a label-lookup task to asyncTasks, which the caller must wait
        /// on before reading ValueList or Error.
        /// </summary>
        protected static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttribute> attributes, string value, string name, AttributeDataType dataType, int sequenceNumber, Guid templateId, ICollection<PredefinedValue> predefinedValues, bool isRequired, bool isMultiValue, ICollection<EBStorageSettings> ebStorageSettings, IList<Task> asyncTasks, bool skipHidden = false)
        {
            // A ValueWithJustification type is shown as a header plus per-value justification
            // rows, not as one field.
            bool                           isImpactAssesment = dataType == AttributeDataType.ValueWithJustification;
            Dictionary<string, string>     justificationsByValue = new Dictionary<string, string>();
            string[]                       values = null;
            PWRFIAttributeRole             role;
            // By default the raw string is the single value; it is replaced below when it parses
            // as a JSON array.
            if (value != null)
            {
                values = new[] {value};   
            }
            
            try
            {
                // Text that is not a JSON array makes JArray.Parse throw a JsonReaderException,
                // which the empty catch swallows, so a plain value such as "abc" stays as ["abc"].
                var arr = value == null ? null : JArray.Parse(value);
                if (arr != null)
                {
                    var lst = new List<string>();
                    foreach (var token in arr.Children())
                    {
                        if (!isImpactAssesment)
                        {
                            lst.Add(token.Value<string>());
                        }
                        else
                        {
                            // For impact assessments each array element is itself a JSON object in
                            // string form; e.g. ["{\"value\":\"Cost\",\"justification\":\"over
                            // budget\"}"] yields values ["Cost"] and the justification map {Cost:
                            // "over budget"}. A repeated value keeps its last justification.
                            JObject obj = JObject.Parse(token.Value<string>());
                            var v = obj["value"].Value<string>();
                            lst.Add(v);
                            var justification = obj["justification"].Value<string>();
                            justificationsByValue[v] = justification;
                        }
                    }
                    values = lst.ToArray();
                }
            }
            catch (JsonException)
            {
            }                
            // The id encodes the sequence number and data type, and Convert returns both the
            // display type and, through role, any special role such as an EB object reference.
            var attr = new PWRFIAttribute(CreateRfiAttributeId(sequenceNumber, dataType), name, values, PWTransmittalViewData.Convert(dataType, out role), templateId, isRequired, isMultiValue);
            if (predefinedValues != null)
            {
                // Predefined values replace free text with a pick list, built by
                // CreateAttributeValueList.
                attr.ValueList = CreateAttributeValueList(predefinedValues, isMultiValue);
            }

            // The impact-assessment header role takes precedence, so such attributes never
            // schedule EB lookups.
            if (isImpactAssesment)
            {
                attr.Role = PWRFIAttributeRole.ImpactAssessmentHeader;
            }
            else if (role != PWRFIAttributeRole.Default)
            {
                attr.Role = role;
                EbObjectClassType ebClass = EbObjectClassType.Unknown;
                
                // EB lookups need at least one enabled storage and a task list to register into;
                // otherwise the class stays Unknown and no lookup is made.
                if (ebStorageSettings != null && ebStorageSettings.Any(s => s.IsEnabled) && asyncTasks != null)
                {
                    ebClass = Convert(role);
                }

                // An attribute with no values has nothing to resolve, so no task is created for
                // it.
                if (asyncTasks != null && ebClass != EbObjectClassType.Unknown && attr.Values != null && attr.Values.Any())
                {
                    try
                    {
                        // The outer GetEbObjectLabels groups the ids by repository and calls the
                        // lambda once per repository, which binds ebClass into the per-repository
                        // query.
                        var task = GetEbObjectLabels(logScope, ebStorageSettings, attr.Values, attr,
                            (log, storage, ids) => GetEbObjectLabels(log, storage, ebClass, ids))
                            .ContinueWith(t =>
                            {
                                // The continuation runs whether the lookup succeeded or not; on
                                // success the lookup has already set ValueList and Error, so only
                                // a fault needs handling here.
                                if (!t.IsFaulted)
                                    return;
                                attr.Error = Resources.ErrorAssetWiseAttributeIdParsing;
                                System.Diagnostics.Trace.WriteLine("Could not recognize RFI attribute values.");
                                System.Diagnostics.Trace.WriteLine(t.Exception.ToString());
                            });

                        logScope.Log("Scheduled GetEbObjectLabels tasks");
                        // The continuation task is what is registered, so waiting on it also waits
                        // for the lookup and its fault handling.
                        asyncTasks.Add(task);
                    }
                    catch (FormatException fe)
                    {
                        // Sets the same localized parsing message as the faulted-task path, so
                        // both report failures the same way.
                        attr.Error = Resources.ErrorAssetWiseAttributeIdParsing;
                        System.Diagnostics.Trace.WriteLine("Could not recognize RFI attribute values.");
                        System.Diagnostics.Trace.WriteLine(fe.ToString());
                    }
                }
            }

            // The header is added before its rows; the final ordering by id in
            // CollectCustomAttributes keeps it ahead of them.
            attributes.Add(attr);

            if (isImpactAssesment && predefinedValues != null)
            {
                // Row numbering starts at 1 because child number 0 belongs to the header's id.
                short rowSeq = 1;
                foreach (PredefinedValue v in predefinedValues)
                {
                    // With skipHidden, predefined values that have no justification in the stored
                    // value get no row.
                    if (skipHidden && !justificationsByValue.ContainsKey(v.Value))
                    {
                        continue;
                    }
                    // Values without a stored justification still get a row, with an empty text.
                    var justValue = justificationsByValue.ContainsKey(v.Value) ? justificationsByValue[v.Value] : "";
                    // Rows are typed as strings and labelled with the predefined description, or
                    // its value when the description is empty; JustificationFilter links each row
                    // back to its predefined value.
                    var rowAttr = new PWRFIAttribute(CreateRfiAttributeId(sequenceNumber, AttributeDataType.String, rowSeq++), string.Format(Resources.Label_RFI_Justification_Row, string.IsNullOrEmpty(v.Description) ? v.Value : v.Description), justValue)
                                  {
                                      Indent = 1,
                                      Role = PWRFIAttributeRole.ImpactAssessmentRow,
                                      JustificationFilter = v.Value
                                  };
                    attributes.Add(rowAttr);
                }
            }
        }

        /// <summary>
        /// An empty predefined set gives null; single-value lists gain a leading blank entry so the
        /// choice can be cleared, e.g. three values give four entries, while multi-value lists get
        /// exactly the predefined values.
        /// </summary>
        private static IList<ValueListEntry> CreateAttributeValueList(ICollection<PredefinedValue> predefinedValues, bool isMultiValue)
        {
            if (!predefinedValues.Any())
            {
                return null;
            }
            var  values = new List<ValueListEntry>(predefinedValues.Count + (isMultiValue ? 0 : 1));
            if (!isMultiValue)
            {
                values.Add(new ValueListEntry{ Value = "", Description = "" });
            }
            values.AddRange(predefinedValues.Select(v => new ValueListEntry { Value = v.Value, Description = CreateValueListDescription(v) }));
            return values;
        }
        
        /// <summary>
        /// Only the four EB roles map to an object class; any other role yields Unknown, which
        /// stops a lookup from being scheduled.
        /// </summary>
        private static EbObjectClassType Convert(PWRFIAttributeRole role)
        {
            var ebClass = EbObjectClassType.Unknown;
            switch (role)
            {
                case PWRFIAttributeRole.EBDocument:
                    ebClass = EbObjectClassType.Document;
                    break;
                case PWRFIAttributeRole.EBLocation:
                    ebClass = EbObjectClassType.Location;
                    break;
                case PWRFIAttributeRole.EBProject:
                    ebClass = EbObjectClassType.Project;
                    break;
                case PWRFIAttributeRole.EBTag:
                    ebClass = EbObjectClassType.Tag;
                    break;
            }
            return ebClass;
        }

        private static Task<ValuesWithError> GetEbObjectLabels(ILogContext logScope, EBStorageSettings ebStorageSettings, EbObjectClassType ebClass, IEnumerable<int> ids)
        {
            // Task.Run moves the repository query onto the thread pool.
            return Task.Run(() => GetEbObjectLabelsAsync(logScope, ebStorageSettings, ebClass, ids));
        }

        /// <summary>
        /// Every exception is caught and turned into the result's Error, so the returned task does
        /// not fault on service errors and one failing repository does not stop the others.
        /// </summary>
        private static async Task<ValuesWithError> GetEbObjectLabelsAsync(ILogContext logScope, EBStorageSettings ebStorageSettings, EbObjectClassType ebClass, IEnumerable<int> ids)
        {
            AssetWiseConfiguration config = ebStorageSettings.ToAssetWiseConfiguration();
            EbClient               client = EbClient.CreateInstance(config, logScope);
            var                    attribute = new ValuesWithError();
            try
            {
                logScope.Log("EbClient.GetEbObjectsAsync ({0})", config.GatewayURL);
                var objects = await client.GetEbObjectsAsync(ebClass, ids).ConfigureAwait(false);
                // Each EB object becomes an EB entry tagged with this repository and is then
                // copied to a plain entry that keeps only Value, Description and Uri.
                attribute.ValueList = objects.Select(a => CreateEBValueListEntry(ebStorageSettings.Id, a)).Select(a => new ValueListEntry { Value = a.Value, Description = a.Description, Uri = a.Uri })
                                             .ToList();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("EbClient.GetEbObjectsAsync has thrown an exception");
                System.Diagnostics.Trace.WriteLine(ex.ToString());
                attribute.Error = ExtractAssetWiseExceptionMessage(ex);
            }

            return attribute;
        }

        /// <summary>
        /// Resolves every stored id to a label: ids are grouped per repository, getLabelsFn runs
        /// once per configured repository, and the results are merged onto attribute. ToDictionary
        /// throws if two settings share an Id.
        /// </summary>
        public static async Task GetEbObjectLabels(ILogContext logScope, ICollection<EBStorageSettings> ebStorageSettings, IEnumerable<string> ids, PWRFIAttribute attribute, Func<ILogContext, EBStorageSettings, IEnumerable<int>, Task<ValuesWithError>> getLabelsFn)
        {
            var settingsById =ebStorageSettings.ToDictionary(r => r.Id);
            var ebObjectsIdsByRepository = GroupEbObjectsByRepository(settingsById, ids);

            var tasks = new List<Task<ValuesWithError>>();
            foreach (KeyValuePair<Guid, IEnumerable<int>> repoIds in ebObjectsIdsByRepository)
            {
                // Groups whose repository is not among the settings are skipped without an error.
                if (settingsById.ContainsKey(repoIds.Key))
                {
                    tasks.Add(getLabelsFn(logScope, settingsById[repoIds.Key], repoIds.Value));
                }
            }

            logScope.Log("Waiting for {0} GetEbObjectLabels tasks to complete", tasks.Count);
            ValuesWithError[] attributes = await Task.WhenAll(tasks).ConfigureAwait(false);
            logScope.Log("All GetEbObjectLabels tasks ({0}) finished processing", tasks.Count);
            // Only the first non-empty error is kept; e.g. with two repositories where one fails
            // and one returns two entries, Error holds that failure's message and ValueList holds
            // the two entries.
            attribute.Error = attributes.Select(t => t.Error).FirstOrDefault(e => !string.IsNullOrEmpty(e));

            var validValueLists = attributes.Where(t => t.ValueList != null).ToList();
            // When nothing succeeded, including the case of no tasks at all, ValueList is cleared
            // to null.
            if (!validValueLists.Any())
            {
                attribute.ValueList = null;
                return;
            }

            // Lists are concatenated in the order the repository tasks were created.
            attribute.ValueList = validValueLists.Select(t => t.ValueList.ToList()).Aggregate((List<ValueListEntry> acc, List<ValueListEntry> list) => acc.Concat(list).ToList());
        }

        /// <summary>
        /// Same grouping, with the map from parsed ids back to their original strings discarded.
        /// </summary>
        internal static IDictionary<Guid, IEnumerable<int>> GroupEbObjectsByRepository(IDictionary<Guid, EBStorageSettings> repositories, IEnumerable<string> values)
        {
            Dictionary<EbObjectPropertyValue, string> originalIdByValue = null;
            return GroupEbObjectsByRepository(repositories, values, ref originalIdByValue);
        }
            
        /// <summary>
        /// Each distinct value is either a bare integer or a JSON EbObjectPropertyValue. Bare
        /// integers belong to the only configured repository: Single throws unless there is exactly
        /// one, and a null dictionary gives Guid.Empty. Two strings that parse to keys the comparer
        /// treats as equal make ToDictionary throw.
        /// </summary>
        internal static IDictionary<Guid, IEnumerable<int>> GroupEbObjectsByRepository(IDictionary<Guid, EBStorageSettings> repositories, IEnumerable<string> values, ref Dictionary<EbObjectPropertyValue, string> accumulatedOriginalIds)
        {
            var valueByIds = values.Distinct().ToDictionary(
                v =>
                {
                    if (int.TryParse(v, out int objectId))
                    {
                        return new EbObjectPropertyValue {ObjectId = objectId.ToString(), RepositoryId = repositories == null ? Guid.Empty : repositories.Single().Key};
                    }

                    return JsonConvert.DeserializeObject<EbObjectPropertyValue>(v);
                }
                , new EbObjectPropertyValueComparer());
            var ids = valueByIds.Keys;

            // On the first call the accumulator starts as this call's map; the concat then merges
            // old and new entries, and for a key seen more than once the last original string
            // wins.
            if (accumulatedOriginalIds == null)
            {
                accumulatedOriginalIds = valueByIds;
            }

            accumulatedOriginalIds = accumulatedOriginalIds.Concat(valueByIds).GroupBy(kvp => kvp.Key, kvp => kvp.Value).ToDictionary(g => g.Key, g => g.Last(), new EbObjectPropertyValueComparer());

            // The result maps each repository to its object ids parsed back to integers; e.g. with
            // one repository R, the values ["12", "12", "{...ObjectId \"7\" in R...}"] give {R:
            // [12, 7]}.
            return (from i in ids
                    where i != null
                    group i by i.RepositoryId)
                   .ToDictionary(g => g.Key, g => g.Select(x => int.Parse(x.ObjectId)));
        }
        
        /// <summary>
        /// Gives the message of the innermost meaningful exception, with the login failure
        /// localized.
        /// </summary>
        internal static string ExtractAssetWiseExceptionMessage(Exception e)
        {
            return PreprocessAssetWiseException(e).Message;
        }

        internal static Exception PreprocessAssetWiseException(Exception e)
        {
            // Aggregates are unwrapped recursively through their first inner exception, so only
            // that one is reported.
            if (e is AggregateException aggregateException)
            {
                return PreprocessAssetWiseException(aggregateException.InnerExceptions.First());
            }

            if (!(e is global::WSGSharp.Error wsgError))
            {
                return e;
            }

            // A WSG login failure is rebuilt with the localized message while keeping the server's
            // description; other WSG errors pass through unchanged.
            if (wsgError.ErrorId == "LoginFailed")
            {
                return new global::WSGSharp.Error(new global::WSGSharp.WSGServerError()
                                                  {
                                                      ErrorId = "LoginFailed",
                                                      ErrorMessage = Resources.ErrorAssetWiseLoginFailed,
                                                      ErrorDescription = wsgError.ErrorDescription,
                                                  });
            }

            return wsgError;
        }

        internal static EBValueListEntry CreateEBValueListEntry(Guid repositoryId, EbObjectModel r)
        {
            // The description combines name and code, e.g. "Pump 1 (P-001)"; Value holds the EB
            // object id.
            return new EBValueListEntry
                   {
                       Value = r.Id,
                       Code = r.Code,
                       DisplayValue = r.DisplayName,
                       Description = $"{r.DisplayName} ({r.Code})",
                       Uri = r.Url,
                   };
        }
        
        /// <summary>
        /// Produces "value - (description)", or the bare value when there is no description.
        /// </summary>
        private static string CreateValueListDescription(PredefinedValue v)
        {
            if (string.IsNullOrEmpty(v.Description))
            {
                return v.Value;
            }

            return $"{v.Value} - ({v.Description})";
        }

        /// <summary>
        /// Packs the ids into the Guid's fields: the first holds sequenceNumber + 50, the second
        /// the child number, the third the data type's numeric value, and the last eight bytes are
        /// zero. Guid comparison checks these fields in that order, so sorting by id orders
        /// attributes by sequence number and puts each header (child 0) before its rows 1, 2, and
        /// so on.
        /// </summary>
        internal static Guid CreateRfiAttributeId(int sequenceNumber, AttributeDataType dataType = AttributeDataType.String, short childSequenceNumber = 0)
        {
            short dt = (short)dataType;
            return new Guid(sequenceNumber + 50, childSequenceNumber, dt, new byte[8]);
        }

        /// <summary>
        /// Creates the specified BTS RFI package.
        /// </summary>
        /// <param name="bcKey">The bentley connect key.</param>
        /// <param name="logScope">The log scope.</param>
        /// <param name="package">The BTS package.</param>
        /// <param name="currentUserEmail">The current user email.</param>
        /// <param name="availableClassifications">Available project classifications.</param>
        /// <param name="ebStorageSettings">EB repositories configured at the BTS Center.</param>
        /// <param name="isClassificationRequired">Value indicating whether classification is required.</param>
        /// <returns>New <see cref="PWRFI" /> instance.</returns>
        public static PWRFI From(string bcKey, ILogContext logScope, IncomingRFI package, string currentUserEmail, ICollection<EBStorageSettings> ebStorageSettings, string[] availableClassifications, bool isClassificationRequired)
        {
            // As with the outgoing factory, EbSettings is assigned only after the PWIncomingRFI
            // constructor returns.
            return new PWIncomingRFI(bcKey, logScope, package, currentUserEmail, availableClassifications, isClassificationRequired)
                   {
                       EbSettings = ConvertEbSettings(ebStorageSettings)
                   };
        }

        /// <summary>
        /// Attachments built from BTS files start in the Existing state; the PW document id,
        /// sequence and binding id come from the file's bindings.
        /// </summary>
        protected static PWRFIAttachment ConvertRfiAttachment(Guid id, File file)
        {
            return new PWRFIAttachment
                   {
                       Id = id,
                       FileId = file.Id,
                       FileName = file.Name,
                       FileUri = file.Url,
                       FileType = PWHelper.GetFileType(file),
                       State = PWAttachmentState.Existing,
                       PWAttachmentGuid = PWHelper.GetPWDocId(file.Bindings),
                       PwSequenceNo = PWHelper.GetPWDocSequence(file.Bindings),
                       BindingId = PWHelper.GetPWBindingId(file.Bindings),
                   };
        }


        /// <summary>
        /// A pending advisory answer counts as not required once the requester has answered;
        /// statuses other than Answered and Pending throw.
        /// </summary>
        internal static PWAdvisoryAnswerStatus ConvertStatus(AdvisoryAnswerStatus answerStatus, bool hasRequesterAnswered)
        {
            switch (answerStatus)
            {
                case AdvisoryAnswerStatus.Answered:
                    return PWAdvisoryAnswerStatus.Answered;
                case AdvisoryAnswerStatus.Pending:
                    return hasRequesterAnswered? PWAdvisoryAnswerStatus.NotRequired: PWAdvisoryAnswerStatus.Pending;
                default:
                    throw new ArgumentOutOfRangeException(nameof(answerStatus));
            }
        }

        /// <summary>
        /// Returns one attribute per template, plus impact-assessment rows, whether or not a stored
        /// value exists, sorted by id. Values are matched by template id, and a later custom
        /// attribute with the same template id overwrites an earlier one.
        /// </summary>
        internal static PWRFIAttribute[] CollectCustomAttributes(ILogContext logScope, OutgoingPackageItemAttributeTemplate[] attributeTemplates, OutgoingPackageTemplatableProperty[] customAttributes, ICollection<EBStorageSettings> ebStorageSettings, bool skipHidden = false)
        {
            var attributes = new List<PWRFIAttribute>();
            var attributesByTemplateId = new Dictionary<Guid, string>();
            if (customAttributes != null)
            {
                foreach (var attr in customAttributes)
                {
                    attributesByTemplateId[attr.Template.Id] = attr.Value;
                }
            }

            if (attributeTemplates != null)
            {
                var asyncTasks = new List<Task>();
                // The settings are copied once to an array and shared by all templates in this
                // call.
                var ebStorageSettingsList = ebStorageSettings == null ? null : ebStorageSettings.ToArray();
                foreach (var tpl in attributeTemplates)
                {
                    string value = null;
                    if (attributesByTemplateId.ContainsKey(tpl.Id))
                    {
                        value = attributesByTemplateId[tpl.Id];
                    }

                    CreatePWRFIAttribute(logScope, attributes, value, tpl, ebStorageSettingsList, asyncTasks, skipHidden);
                }

                if (asyncTasks.Any())
                {
                    // Blocks for at most EbLabelTimeout; the attributes are returned after that
                    // even if some lookups have not finished.
                    Task.WaitAll(asyncTasks.ToArray(), EbLabelTimeout);
                    logScope.Log("Finished pending tasks");
                }
            }

            return attributes.OrderBy(a => a.Id).ToArray();
        }

        /// <summary>
        /// Statuses are checked in a fixed precedence: unissued RFIs are Draft, or IssueInProgress
        /// while being issued; after issue, a recall outranks a recipient rejection, and only then
        /// is the RFI Issued.
        /// </summary>
        protected static RFIStatuses GetRFIStatus(OutgoingRFI rfi)
        {
            if (!rfi.IssuedDate.HasValue)
            {
                return rfi.IssueStatus == IssueStatus.BeingIssued ? RFIStatuses.IssueInProgress : RFIStatuses.Draft;
            }

            if (rfi.RecalledDate.HasValue)
            {
                return RFIStatuses.Recalled;
            }

            // One rejecting recipient is enough to mark the whole RFI Rejected.
            if (rfi.Recipients.Any(x => x.RejectedDate.HasValue))
            {
                return RFIStatuses.Rejected;
            }

            return RFIStatuses.Issued;
        }
    }
}
