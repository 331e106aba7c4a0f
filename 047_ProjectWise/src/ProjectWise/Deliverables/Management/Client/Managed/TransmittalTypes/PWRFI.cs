/*
 * An abstract base for RFI packages: subclasses supply the question, recipients, responses,
 * attachments and audit data, and static helpers here build the attribute objects shown for them.
 * Attribute templates and stored values go through CreatePWRFIAttribute, which splits JSON-array
 * values, builds value lists, adds justification rows and, for EB roles, starts async label
 * lookups. Those lookups group object ids by repository, query each enabled storage, and merge the
 * labels and the first error back into the attribute. CollectCustomAttributes waits for the
 * lookups for at most EbLabelTimeout and returns the attributes sorted by id. The two From
 * factories build the outgoing or incoming subclass and attach only the enabled storage settings.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Objects;
using BTSTypes.Operations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WSGSharp;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using RFI = BTSTypes.IncomingRFI;
using Properties = ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public abstract class PWRFI : PWPackageBase
    {
        /// <summary>
        /// CollectCustomAttributes waits at most this many minutes for pending label lookups before
        /// it returns.
        /// </summary>
        private const int EB_LABEL_TIMEOUT_MIN = 3;

        protected internal static TimeSpan EbLabelTimeout
        {
            get { return TimeSpan.FromMinutes(EB_LABEL_TIMEOUT_MIN); }
        }

        protected PWRFI(string bentleyConnectKey, string currentUser) : base(bentleyConnectKey, currentUser)
        {
        }

        public abstract RFIStatuses RFIStatus { get; }

        public abstract string Question { get; }

        public abstract Guid? ForwardedFrom { get; }

        public abstract DraftTemplateType TemplateType { get; }

        public abstract Guid? TemplateGuid { get; }

        public abstract Guid QuestionID { get; }

        public abstract PackageQuestionPriority QuestionPriority { get; }

        /// <summary>
        /// Any priority other than the three named values gets the label "?".
        /// </summary>
        public static string ToLabel(PackageQuestionPriority priority)
        {
            switch (priority)
            {
                case PackageQuestionPriority.High: return Properties.Priority_High;
                case PackageQuestionPriority.Medium: return Properties.Priority_Medium;
                case PackageQuestionPriority.Low: return Properties.Priority_Low;
                default: return "?";
            }
        }

        /// <summary>
        /// Builds the entries in High, Medium, Low order; each Value is the enum's integer as a
        /// string, so stored values must be those integers to match.
        /// </summary>
        internal static IList<ValueListEntry> CreatePriorityAttributeValueList()
        {
            IList <ValueListEntry> avl = new List<ValueListEntry>();
            foreach (var priority in new[] {PackageQuestionPriority.High, PackageQuestionPriority.Medium, PackageQuestionPriority.Low})
                avl.Add(new ValueListEntry { Value = ((int)priority).ToString(), Description = ToLabel(priority) });
            return avl;
        }

        public abstract string FoundBy { get; }

        public abstract DateTime? FoundDate { get; }

        public abstract PWRFIRecipient MainRecipient { get; }

        public abstract IEnumerable<PWRFIRecipient> CCRecipients { get; }

        public abstract IEnumerable<PWRFIRecipient> AdvisoryRecipients { get; }

        public abstract IEnumerable<PWRFIAttachment> Attachments { get; }

        public abstract IEnumerable<PWRFIResponse> Responses { get; }

        public abstract PWTrExternalPerson CreatedBy { get; }

        public abstract DateTime CreatedDate { get; }

        public abstract PWTrExternalPerson LastModifiedBy { get; }

        public abstract DateTime LastModifiedDate { get; }

        /// <summary>
        /// The From factories set this to only the enabled storage settings, or null when none were
        /// given.
        /// </summary>
        public ICollection<EBStorageSettings> EbSettings;

        /// <summary>
        /// EbSettings is set by the object initializer, which runs after the PWOutgoingRFI
        /// constructor, so that constructor cannot see the filtered settings.
        /// </summary>
        public static PWRFI From(string bcKey, ILogContext logScope, OutgoingRFI package, string currentUserEmail, ICollection<EBStorageSettings> ebStorageSettings, IList<Project.Classification> classifications, bool isClassificationRequired)
        {
            var rfi = new PWOutgoingRFI(bcKey, logScope, package, currentUserEmail, classifications, isClassificationRequired)
            {
                EbSettings = ConvertEbSettings(ebStorageSettings)
            };
            return rfi;
        }

        /// <summary>
        /// Null input gives null rather than an empty array; otherwise the result keeps only
        /// settings with IsEnabled true.
        /// </summary>
        internal static EBStorageSettings[] ConvertEbSettings(ICollection<EBStorageSettings> ebStorageSettings)
        {
            return ebStorageSettings == null ? null : ebStorageSettings.Where(s => s.IsEnabled).ToArray();
        }

        public abstract IEnumerable<PWRFIAttribute> Attributes { get; }

        /// <summary>
        /// With no classification list, a non-empty current value becomes a one-item list so that
        /// it can still be shown; with neither, the result is null.
        /// </summary>
        internal static IList<ValueListEntry> CreateClassificationAttributeValueList(ICollection<Project.Classification> classifications, string currentValue = null)
        {
            if(null == classifications)
            {
                if (string.IsNullOrEmpty(currentValue))
                    return null;
                classifications = new [] {new Project.Classification {Value = currentValue}};
            }

            return CreateClassificationAttributeValueList(classifications.Select(c=>c.Value).ToArray(), currentValue);
        }

        /// <summary>
        /// Returns null for a null or empty list. For example, classifications {"A","B"} with
        /// current value "c" give a blank entry, then A, B, c; current value "a" matches "A"
        /// case-insensitively and adds nothing.
        /// </summary>
        internal static IList<ValueListEntry> CreateClassificationAttributeValueList(string[] classifications, string currentValue = null)
        {
            if (null == classifications || !classifications.Any())
                return null;
            var avl =
                classifications.Select(
                    v =>
                    new ValueListEntry {Value = v, Description = v}).ToList();
            // The blank first entry lets the user leave the classification unset.
            avl.Insert(0, new ValueListEntry { Value = "", Description = "" });
            if (!string.IsNullOrEmpty(currentValue) &&
                !avl.Any(entry => entry.Value.Equals(currentValue, StringComparison.CurrentCultureIgnoreCase)))
                avl.Add(new ValueListEntry {Value = currentValue, Description = currentValue});
            return avl;
        }

        /// <summary>
        /// Passes no storage settings and no task list, so no label lookup is started; any
        /// justification rows made along with the attribute are added to the templates as well.
        /// </summary>
        internal static void CreatePWRFIAttribute(ILogContext logScope,List<PWRFIAttributeTemplate> templates, ProjectSetItemAttributeTemplate tpl)
        {
            var tmpList = new List<PWRFIAttribute>();
            CreatePWRFIAttribute(logScope, tmpList, null, tpl.Name, tpl.DataType, tpl.SequenceNumber, tpl.Id, tpl.PredefinedValues, tpl.IsValueRequired,
                tpl.IsMultiValue, null, null);
            templates.AddRange(tmpList.Select(a => a));
        }

        /// <summary>
        /// Takes every attribute setting from the template, including its Id.
        /// </summary>
        protected static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttribute> attributes, string value,
            OutgoingPackageItemAttributeTemplate tpl, ICollection<EBStorageSettings> ebStorageSettings, IList<Task> asyncTasks, bool skipHidden = false)
        {
            CreatePWRFIAttribute(logScope, attributes, value, tpl.Name, tpl.DataType, tpl.SequenceNumber, tpl.Id, tpl.PredefinedValues,
                tpl.IsValueRequired, tpl.IsMultiValue, ebStorageSettings, asyncTasks, skipHidden);
        }

        /// <summary>
        /// Takes the value from the templatable property and the other settings from its property
        /// template.
        /// </summary>
        protected static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttribute> attributes, TemplatableProperty attr,
            PropertyTemplate tpl, ICollection<EBStorageSettings> ebStorageSettings, IList<Task> asyncTasks)
        {
            CreatePWRFIAttribute(logScope, attributes, attr.Value, tpl.Name, tpl.DataType, tpl.SequenceNumber, Guid.Empty, tpl.PredefinedValues,
                tpl.IsValueRequired, tpl.IsMultiValue, ebStorageSettings, asyncTasks);
        }

        /// <summary>
        /// Adds one attribute to the list and, for justification types with predefined values, one
        /// extra row per predefined value after it. For EB roles with values, it adds a
        /// label-lookup task to asyncTasks, and that task later fills the attribute's ValueList and
        /// Error.
        /// </summary>
        protected static void CreatePWRFIAttribute(ILogContext logScope, List<PWRFIAttribute> attributes, string value, string name,
            AttributeDataType dataType, int sequenceNumber, Guid templateId, ICollection<PredefinedValue> predefinedValues,
            bool isRequired, bool isMultiValue,
            ICollection<EBStorageSettings> ebStorageSettings, IList<Task> asyncTasks, bool skipHidden = false)
        {
            bool isJustification = dataType == AttributeDataType.JustificationAttachment;
            var justificationLookup = new Dictionary<string, string>();
            // When the value is not a JSON array, it is kept as a single raw value.
            var values = null == value ? null : new[] {value};
            try
            {
                // A JSON array value such as ["12","15"] becomes the values 12 and 15; a plain
                // value like "abc" makes JArray.Parse throw a JsonException, which is caught, so
                // the single raw value stays in use.
                var array = null == value ? null : JArray.Parse(value);
                if (null != array)
                {
                    var list = new List<string>();
                    foreach (var item in array.Children())
                    {
                        if (!isJustification)
                        {
                            list.Add(item.Value<string>());
                        }
                        else
                        {
                            // Each justification item is itself a JSON object text with "value"
                            // and "justification" fields; the value goes into the list and the
                            // justification text is kept by value for the rows below.
                            var justification = JObject.Parse(item.Value<string>());
                            var vals = justification["value"].Value<string>();
                            list.Add(vals);
                            var just = justification["justification"].Value<string>();
                            justificationLookup[vals] = just;
                        }
                    }
                    values = list.ToArray();
                }
            }
            catch (JsonException)
            {
            }

            // The id comes from the template's sequence number and data type, so sorting by id
            // follows template order.
            var id = CreateRfiAttributeId(sequenceNumber, dataType);
            PWRFIAttributeRole role;
            // PWTransmittalViewData.Convert maps the data type to a display type and reports
            // through role whether the attribute has a special role.
            var attribute = new PWRFIAttribute(
                id,
                name,
                values,
                PWTransmittalViewData.Convert(dataType, out role),
                templateId,
                isRequired,
                isMultiValue);
            // A template with an empty predefined list gets no value list, because
            // CreateAttributeValueList returns null for it.
            if (null != predefinedValues)
                attribute.ValueList = CreateAttributeValueList(predefinedValues, isMultiValue);
            if (isJustification)
            {
                // Justification attributes always get the header role, whatever role Convert
                // reported, and never start a label lookup.
                attribute.Role = PWRFIAttributeRole.ImpactAssessmentHeader;
            }
            else if (role != default(PWRFIAttributeRole))
            {
                attribute.Role = role;
                var ebClass = EbObjectClassType.Unknown;
                // The EB class is looked up only when at least one enabled storage setting exists
                // and a task list is given; otherwise it stays Unknown.
                if (ebStorageSettings != null && ebStorageSettings.Count(s => s.IsEnabled) > 0 && asyncTasks != null)
                    ebClass = Convert(role);
                // The lookup is skipped when the class is the enum's default value or the
                // attribute has no values.
                if (asyncTasks != null && ebClass != default(EbObjectClassType) && attribute.Values != null && attribute.Values.Any())
                {
                    try
                    {
                        // A failure inside the lookup faults its task; the continuation then sets
                        // a parse error on the attribute and writes the exception to the trace.
                        var task = GetEbObjectLabels(logScope, ebStorageSettings, attribute.Values, attribute,
                            (log, storage, ids) => GetEbObjectLabels(log, storage, ebClass, ids))
                            .ContinueWith(t =>
                            {
                                if (!t.IsFaulted)
                                    return;
                                attribute.Error = Properties.ErrorAssetWiseAttributeIdParsing;
                                Trace.WriteLine("Could not recognize RFI attribute values.");
                                Trace.WriteLine(t.Exception.ToString());
                            });
                        logScope.Log("Scheduled GetEbObjectLabels tasks");
                        // The task added is the continuation, which completes even when the lookup
                        // failed, so waiting on it does not throw for a lookup error.
                        asyncTasks.Add(task);
                    }
                    catch (FormatException e)
                    {
                        attribute.Error = Properties.ErrorAssetWiseAttributeIdParsing;
                        Trace.WriteLine("Could not recognize RFI attribute values.");
                        Trace.WriteLine(e.ToString());
                    }
                }
            }
            // The header goes in before its rows, and the row ids share its sequence number with
            // higher child numbers, so sorting by id keeps the rows under it.
            attributes.Add(attribute);

            // One Text row is made per predefined value, numbered from 1, labelled with the
            // value's description or, if that is empty, the value, and filled with the stored
            // justification or an empty string.
            if (isJustification && null != predefinedValues)
            {
                var rowIndex = (short) 1;
                foreach (var pv in predefinedValues)
                {
                    // With skipHidden, predefined values that have no stored justification get no
                    // row.
                    if(skipHidden && !justificationLookup.ContainsKey(pv.Value))
                        continue;
                    var just = justificationLookup.ContainsKey(pv.Value) ? justificationLookup[pv.Value] : "";
                    attributes.Add(new PWRFIAttribute(
                        CreateRfiAttributeId(sequenceNumber, AttributeDataType.Text, rowIndex++),
                        String.Format(Properties.Label_RFI_Justification_Row,
                            string.IsNullOrEmpty(pv.Description) ? pv.Value : pv.Description), just) {
                                Indent = 1,
                                Role = PWRFIAttributeRole.ImpactAssessmentRow,
                                JustificationFilter = pv.Value
                            });
                }
            }
        }

        /// <summary>
        /// Returns null when there are no predefined values. A single-value list starts with a
        /// blank entry so that no value can be chosen; a multi-value list does not, which is why
        /// the capacity adds one only for single values.
        /// </summary>
        private static IList<ValueListEntry> CreateAttributeValueList(
            ICollection<PredefinedValue> predefinedValues, bool isMultiValue)
        {
            if (!predefinedValues.Any())
                return null;

            var avl = new List<ValueListEntry>(predefinedValues.Count + (isMultiValue ? 0 : 1));
            if (!isMultiValue)
                avl.Add(new ValueListEntry() { Value = "", Description = "" });
            avl.AddRange(predefinedValues.Select(v => new ValueListEntry() { Value = v.Value, Description = CreateValueListDescription(v) }));
            return avl;
        }

        /// <summary>
        /// Only the four EB roles map to a class; any other role gives Unknown.
        /// </summary>
        private static EbObjectClassType Convert(PWRFIAttributeRole role)
        {
            var ebClass = EbObjectClassType.Unknown;
            switch(role)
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

        private static Task<ValuesWithError> GetEbObjectLabels(ILogContext logScope,EBStorageSettings ebStorageSettings, EbObjectClassType ebClass, IEnumerable<int> ids)
        {
            // Run off the main thread.
            return Task.Run(() => GetEbObjectLabelsAsync(logScope,ebStorageSettings, ebClass, ids));
        }

        // Interrogate the given EBStorageSettings for labels associated with the given object ids.
        // Take note that this method can deliver a ValuesWithError object which can contain an error.
        private static async Task<ValuesWithError> GetEbObjectLabelsAsync(ILogContext logScope,EBStorageSettings ebStorageSettings, EbObjectClassType ebClass, IEnumerable<int> ids)
        {
            // Creating the configuration and client sits outside the try, so a failure there
            // faults the returned task, while a failure in the query itself is turned into the
            // Error text.
            var configuration = ebStorageSettings.ToAssetWiseConfiguration();
            var ebClient = EbClient.CreateInstance(configuration);
            var valuesWithError = new ValuesWithError();
            try
            {
                logScope.Log("EbClient.GetEbObjectsAsync ({0})",configuration.GatewayURL);
                // Each object becomes an EB entry and is then reduced to a plain entry keeping
                // only Value, Description and Uri.
                valuesWithError.ValueList = (await ebClient.GetEbObjectsAsync(configuration, ebClass, ids).ConfigureAwait(false))
                    .Select(a => CreateEBValueListEntry(ebStorageSettings.Id, a))
                    .Select(a=> new ValueListEntry(){Value=a.Value,Description = a.Description,Uri = a.Uri}).ToList();
            }
            catch (Exception e)
            {
                Trace.WriteLine("EbClient.GetEbObjectsAsync has thrown an exception");
                Trace.WriteLine(e.ToString());
                valuesWithError.Error = ExtractAssetWiseExceptionMessage(e);
            }
            return valuesWithError;
        }
        /// <summary>
        /// Splits the ids by repository, runs getLabelsFn once per repository that has a matching
        /// storage setting, waits for all of them, and then stores the merged results on the
        /// attribute.
        /// </summary>
        public static async Task GetEbObjectLabels(ILogContext logScope,ICollection<EBStorageSettings> ebStorageSettings, IEnumerable<string> ids,
            PWRFIAttribute attribute, Func<ILogContext,EBStorageSettings, IEnumerable<int>, Task<ValuesWithError>> getLabelsFn)
        {
            // Settings are keyed by Id, so two settings with the same Id make ToDictionary throw.
            var storageSettings = ebStorageSettings.ToDictionary(r => r.Id);

            var repoGroups = PWRFI.GroupEbObjectsByRepository(storageSettings, ids);
            var valuesTasks = new List<Task<ValuesWithError>>();
            foreach (var group in repoGroups)
            {
                // Ids whose repository has no storage setting are left out of the query and get no
                // label.
                if (storageSettings.ContainsKey(group.Key))
                {
                    var temp = group;
                    valuesTasks.Add(getLabelsFn(logScope,storageSettings[temp.Key], temp.Value));
                }
            }
            logScope.Log("Waiting for {0} GetEbObjectLabels tasks to complete",valuesTasks.Count);
            var valuesTuples = await Task.WhenAll(valuesTasks).ConfigureAwait(false);
            logScope.Log("All GetEbObjectLabels tasks ({0}) finished processing",valuesTasks.Count);
            // Only the first non-empty error is kept; the others are dropped.
            attribute.Error = valuesTuples.Select(t => t.Error).FirstOrDefault(e => !string.IsNullOrEmpty(e));
            // Results with a null list are skipped. For example, lists of 2 and 3 entries from two
            // repositories give one list of 5; if every list is null, ValueList becomes null.
            var valuesRecords = valuesTuples.Where(t => null!=t.ValueList).ToList();
            if (!valuesRecords.Any())
                attribute.ValueList = null;
            else
                attribute.ValueList =
                    valuesRecords
                        .Select(t => t.ValueList.ToList())
                        .Aggregate((acc, list) => acc.Concat(list).ToList());
        }

        /// <summary>
        /// Use this overload when no accumulated id map is needed; the map is filled and then
        /// discarded.
        /// </summary>
        internal static IDictionary<Guid, IEnumerable<int>> GroupEbObjectsByRepository(IDictionary<Guid,EBStorageSettings> repositories, IEnumerable<string> values)
        {
            Dictionary<EbObjectPropertyValue, string> ids = null;
            return GroupEbObjectsByRepository(repositories, values, ref ids);
        }

        /// <summary>
        /// Each distinct value is parsed into a repository-qualified id and keyed to its original
        /// string; the result maps each repository id to the numeric object ids it holds.
        /// </summary>
        internal static IDictionary<Guid, IEnumerable<int>> GroupEbObjectsByRepository(IDictionary<Guid,EBStorageSettings> repositories, IEnumerable<string> values, ref Dictionary<EbObjectPropertyValue, string> accumulatedOriginalIds)
        {
            // Parse given values into a unique list of EbObjectPropertyValue objects each referencing the asset wise objects
            // that need to be queried.
            var uniqueIds
                = values.Distinct().ToDictionary(v =>
                    {
                        int ebNumber;
                        // A bare integer belongs to the only repository given; Single throws when
                        // the dictionary holds zero or more than one entry, and a null dictionary
                        // gives Guid.Empty.
                        if (int.TryParse(v, out ebNumber))
                        {
                            return new EbObjectPropertyValue {
                                ObjectId = ebNumber.ToString(),
                                RepositoryId = repositories == null ? Guid.Empty : repositories.Single().Key
                            };
                        }
                        // Any other value must be the JSON form of an EbObjectPropertyValue. Two
                        // distinct strings that parse to equal ids make ToDictionary throw.
                        return JsonConvert.DeserializeObject<EbObjectPropertyValue>(v);
                    }, new EbObjectPropertyValueComparer());
            var originalRepositoryQualifiedIds = uniqueIds.Keys;

            // If this is a secondary call, contribute to accumulated state.
            if (accumulatedOriginalIds == null)
                accumulatedOriginalIds = uniqueIds;

            // Merges this call's ids into the accumulated map; where a key appears twice, the
            // original string from the later source wins. On a first call both sources are the
            // same map, so the result equals uniqueIds.
            accumulatedOriginalIds =
                accumulatedOriginalIds.Concat(uniqueIds)
                    .GroupBy(kvp => kvp.Key, (kvp) => kvp.Value)
                    .ToDictionary(g => g.Key, g => g.Last(), new EbObjectPropertyValueComparer());

            // Null ids are dropped. The object ids are parsed with int.Parse lazily, so a
            // non-numeric ObjectId throws a FormatException only when a group is enumerated.
            var ids
                = (from i in originalRepositoryQualifiedIds
                    where !(null == i)
                    group i by i.RepositoryId into g
                    select new { RepositoryId = g.Key, ObjectIds = g.Select(x => int.Parse(x.ObjectId)) }).ToDictionary(
                        x => x.RepositoryId, x => x.ObjectIds);
            return ids;
        }

        internal static string ExtractAssetWiseExceptionMessage(Exception e)
        {
            return PreprocessAssetWiseException(e).Message;
        }

        /// <summary>
        /// An AggregateException is unwrapped through its first inner exception, recursively;
        /// exceptions other than Error are returned as they are.
        /// </summary>
        internal static Exception PreprocessAssetWiseException(Exception e)
        {
            var ae = e as AggregateException;
            if (null != ae)
                return PreprocessAssetWiseException(ae.InnerExceptions.First());

            var wsg = e as Error;
            if (null == wsg)
                return e;
            // A login failure is replaced by an Error carrying the localized login message and the
            // original description; other Error instances pass through unchanged.
            if(wsg.ErrorId=="LoginFailed")
                return new Error(new WSGServerError {ErrorId = "LoginFailed", ErrorMessage = Properties.ErrorAssetWiseLoginFailed, ErrorDescription = wsg.ErrorDescription });
            return wsg;
        }

        /// <summary>
        /// The Description combines the display name and code, for example a display name Pump and
        /// code P1 give "Pump (P1)".
        /// </summary>
        internal static EBValueListEntry CreateEBValueListEntry(Guid repositoryId, EbObjectModel r)
        {
            return new EBValueListEntry
            {
                Value = r.Id,
                Code = r.Code,
                DisplayValue = r.DisplayName,
                Description = string.Format("{0} ({1})", r.DisplayName, r.Code),
                Uri = r.Url
            };
        }

        /// <summary>
        /// A value 10 with description Ten gives "10 - (Ten)"; with no description, just "10".
        /// </summary>
        private static string CreateValueListDescription(PredefinedValue v)
        {
            if (string.IsNullOrEmpty(v.Description))
                return v.Value;
            return string.Format("{0} - ({1})", v.Value, v.Description);
        }

        /// <summary>
        /// For example, sequence number 3 with child 2 gives a Guid whose first field is 53, whose
        /// second field is 2 and whose third field is the data type; Guid comparison checks these
        /// fields in that order, so ids sort by sequence number, then by child number.
        /// </summary>
        internal static Guid CreateRfiAttributeId(int sequenceNumber, AttributeDataType dataType = AttributeDataType.Text, short childSequenceNumber = 0)
        {
            var dt = (short) dataType;
            return new Guid(
                sequenceNumber + 50,
                childSequenceNumber,
                dt,
                new byte[] {0, 0, 0, 0, 0, 0, 0, 0}
                );
        }

        /// <summary>
        /// EbSettings is assigned after the PWIncomingRFI constructor runs, the same as in the
        /// outgoing factory.
        /// </summary>
        public static PWRFI From(string bcKey, ILogContext logScope, IncomingRFI package, string currentUserEmail, ICollection<EBStorageSettings> ebStorageSettings, string[] availableClassifications, bool isClassificationRequired)
        {
            var rfi = new PWIncomingRFI(bcKey, logScope, package, currentUserEmail, availableClassifications, isClassificationRequired)
            {
                EbSettings = ConvertEbSettings(ebStorageSettings)
            };
            return rfi;
        }

        /// <summary>
        /// Copies the file's identity and location and reads the document id, sequence number and
        /// binding id from the file's bindings; the state is always Existing.
        /// </summary>
        protected static PWRFIAttachment ConvertRfiAttachment(Guid id, File file)
        {
            return new PWRFIAttachment
            {
                Id = id,
                FileId = file.Id,
                FileName = file.Name,
                FileUri = file.Url,
                FileType = file.GetFileType(),
                State = PWAttachmentState.Existing,
                PWAttachmentGuid = file.Bindings.GetPWDocId(),
                PwSequenceNo = file.Bindings.GetPWDocSequence(),
                BindingId = file.Bindings.GetPWBindingId()
            };
        }

        /// <summary>
        /// A pending advisory answer counts as no longer required once the requester has answered;
        /// any status other than Answered or Pending throws.
        /// </summary>
        internal static PWAdvisoryAnswerStatus ConvertStatus(AdvisoryAnswerStatus answerStatus, bool hasRequesterAnswered)
        {
            switch (answerStatus)
            {
                case AdvisoryAnswerStatus.Answered:
                    return PWAdvisoryAnswerStatus.Answered;
                case AdvisoryAnswerStatus.Pending:
                    return hasRequesterAnswered ?  PWAdvisoryAnswerStatus.NotRequired : PWAdvisoryAnswerStatus.Pending;
            }

            throw new ArgumentOutOfRangeException("answerStatus");
        }

        /// <summary>
        /// Custom values are matched to templates by template Id, with the last value winning for a
        /// repeated Id; templates without a value get null. A null template array gives an empty
        /// result.
        /// </summary>
        internal static PWRFIAttribute[] CollectCustomAttributes(ILogContext logScope, OutgoingPackageItemAttributeTemplate[] attributeTemplates, OutgoingPackageTemplatableProperty[] customAttributes, ICollection<EBStorageSettings> ebStorageSettings, bool skipHidden = false)
        {
            var attributes = new List<PWRFIAttribute>();
            var custom = new Dictionary<Guid, string>();
            if (null != customAttributes)
                foreach (var attr in customAttributes)
                    custom[attr.Template.Id] = attr.Value;

            if (null != attributeTemplates)
            {
                var asyncTasks = new List<Task>();
                // All storage settings are passed, including disabled ones; a lookup starts only
                // if at least one is enabled, and the per-repository queries then use every
                // setting whose Id matches.
                var appEbSettings = ebStorageSettings == null ? null : ebStorageSettings.ToArray();
                foreach (var tpl in attributeTemplates)
                {
                    string value = null;
                    if (custom.ContainsKey(tpl.Id))
                        value = custom[tpl.Id];

                    CreatePWRFIAttribute(logScope, attributes, value, tpl, appEbSettings, asyncTasks, skipHidden);
                }
                if(asyncTasks.Any())
                {
                    // WaitAll returns after the timeout even if lookups are still running; those
                    // may set ValueList or Error on attributes after this method has returned
                    // them.
                    Task.WaitAll(asyncTasks.ToArray(), EbLabelTimeout);
                    logScope.Log("Finished pending tasks");
                }
            }
            // Sorting by id puts attributes in sequence-number order and keeps each justification
            // row under its header.
            return attributes.OrderBy(a => a.Id).ToArray();
        }

        /// <summary>
        /// The checks run in order of precedence: an issued RFI that was recalled is Recalled even
        /// if a recipient rejected it. An unissued RFI is IssueInProgress only when its issue
        /// status is Returned, and Draft otherwise.
        /// </summary>
        protected static RFIStatuses GetRFIStatus(OutgoingRFI rfi)
        {
            if (!rfi.IssuedDate.HasValue)
            {
                if (rfi.IssueStatus == IssueStatus.Returned)
                    return RFIStatuses.IssueInProgress;
                return RFIStatuses.Draft;
            }
            if (rfi.RecalledDate != null)
                return RFIStatuses.Recalled;
            if (rfi.Recipients.Any(x => x.RejectedDate != null))
                return RFIStatuses.Rejected;
            return RFIStatuses.Issued;
        }
    }
}
