namespace Bentley.CONNECT.Analytics.ServiceConfigLib.Sections
    {
    using System;
    using System.Configuration;
    using System.Linq;
    using System.Xml;
    using UploadPluginCommon;

    [ConfigurationCollection(typeof(CloudServiceSettingsElement), AddItemName = "cloudServiceSettings", CollectionType=ConfigurationElementCollectionType.AddRemoveClearMap)]
    public class CloudServiceSettingsCollection : ConfigurationElementCollection
        {
        #region ConfigurationElementCollection overrides

        protected override ConfigurationElement CreateNewElement()
            {
            return new CloudServiceSettingsElement();
            }

#pragma warning disable 114
        protected override Object GetElementKey(ConfigurationElement element)
#pragma warning restore 114
            {
            var elem = (CloudServiceSettingsElement) element;
            return elem.Id;
            }
        
#pragma warning disable 109
        public new void Clear()
            {
            base.BaseClear();
            }

        public void Remove(Guid key)
            {
            base.BaseRemove(key);
            }

        public void Add(CloudServiceSettingsElement element)
            {
            base.BaseAdd(element);
            }
#pragma warning restore 109

        #endregion // ConfigurationElementCollection overrides
        }

    /// <summary>
    /// Single CloudServiceSettings element which is defined by the App.config file.
    /// May represent zero or more "plugin" XML element(s)
    /// </summary>
    public class CloudServiceSettingsElement : ConfigurationElement
        {
        internal const string TagName = "cloudServiceSettings";

#pragma warning disable 109
        /// <summary>
        /// A GUID which represents the UploadService
        /// </summary>
        [ConfigurationProperty("id", IsRequired = true)]
        public Guid Id
            {
            get { return (Guid) this["id"]; }
            set { this["id"] = value; }
            }

        /// <summary>
        /// Uri of the URL where the UploadService is located.
        /// </summary>
        [ConfigurationProperty("uri", IsRequired = true)]
        public Uri Uri
            {
            get { return (Uri) this["uri"]; }
            set { this["uri"] = value; }
            }

        /// <summary>
        /// Contains the authentication information used for uploading to the UploadService.
        /// </summary>
        [ConfigurationProperty("authentication", IsRequired = true)]
        public ServiceAuthenticationElement Authentication
            {
            get { return (ServiceAuthenticationElement) this["authentication"]; }
            set { this["authentication"] = value; }
            }

        /// <summary>
        /// Describes one or more plugin instances for packaging up data to send to the UploadService
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = false, IsKey = false)]
        public PluginCollection Plugins
            {
            get { return this[""] as PluginCollection; }
            set { this[""] = value; }
            }
#pragma warning restore 109
        }

    [ConfigurationCollection(typeof(PluginElement), AddItemName = "plugin", CollectionType=ConfigurationElementCollectionType.AddRemoveClearMap)]
    public class PluginCollection : ConfigurationElementCollection
        {
        #region ConfigurationElementCollection overrides

        protected override ConfigurationElement CreateNewElement()
            {
            return new PluginElement();
            }

        public void Add(PluginElement element)
            {
            base.BaseAdd(element);
            }

        protected override Object GetElementKey(ConfigurationElement element)
            {
            var elem = (PluginElement) element;
            return elem.AssemblyName + elem.TypeName;
            }

        protected override string ElementName
            {
            get { return "plugin"; }
            }

        #endregion // ConfigurationElementCollection overrides
        }

    public class PluginConfigurationElement : ConfigurationElement
        {
        #region Custom ConfigurationElement implementation

        protected override void DeserializeElement(XmlReader reader, bool s)
            {
            var doc = new XmlDocument();
            doc.Load(reader.ReadSubtree());
            Value = doc.DocumentElement;
            }

        protected override bool SerializeElement(XmlWriter writer, bool serializeCollectionKey)
            {            
            if (null == Value)
                {
                return false;
                }

            if (null == writer) return true;
            Value.WriteContentTo(writer);
            return true;
            }

        // Writes the element itself too: a runtime that writes only elements with configuration properties
        // set (Mono) would otherwise leave the plug-in configuration out of the file.
        protected override bool SerializeToXmlElement(XmlWriter writer, string elementName)
            {
            if (null == Value)
                {
                return false;
                }

            if (null == writer) return true;
            writer.WriteStartElement(elementName);
            SerializeElement(writer, false);
            writer.WriteEndElement();
            return true;
            }

        protected override void Unmerge(ConfigurationElement sourceElement, ConfigurationElement parentElement,
            ConfigurationSaveMode saveMode)
            {
            base.Unmerge(sourceElement, parentElement, saveMode);
            Value = ((PluginConfigurationElement) sourceElement).Value;
            }
        #endregion // Custom ConfigurationElement implementation

        public XmlElement Value { get; set; }
        }

    /// <summary>
    /// A single "plugin" xml element defined by the App.config file
    /// </summary>
    public class PluginElement : ConfigurationElement
        {
        internal const string TagName = "plugin";

        #pragma warning disable 109
        /// <summary>
        /// The assembly object where the plugin code lives
        /// </summary>
        [ConfigurationProperty("assembly", IsRequired = true)]
        public String AssemblyName
            {
            get { return (String) this["assembly"]; }
            set { this["assembly"] = value; }
            }        

        /// <summary>
        /// The class that implements the IUploadPlugin interface
        /// </summary>
        [ConfigurationProperty("type", IsRequired = true)]
        public String TypeName
            {
            get { return (String) this["type"]; }
            set { this["type"] = value; }
            }

        /// <summary>
        /// One or more upload sources for pushing data to a UploadService
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = true, IsKey = false)]
        public UploadSourceCollection Sources
            {
            get { return this[""] as UploadSourceCollection; }
            }
        #pragma warning restore 109
        }

    public class ScheduledPushElement : ConfigurationElement
        {
        internal const String TagName = "queuePushSchedule";

        /// <summary>
        /// Default ctor for ScheduledPushElement. Do not use.
        /// </summary>
        public ScheduledPushElement()
            {
  
            }

        /// <summary>
        /// Converts the Enumerable of ScheduledRuns objects into a ScheduledPushElement.
        /// </summary>
        public ScheduledPushElement(uint maxItemsPerPush, 
            System.Collections.Generic.IEnumerable<ScheduledRuns> runs)
            {
            MaxItemsPerPush = maxItemsPerPush;

            var elementList = runs.Select(s => new ScheduledRunsElement(s)).ToList();
            ScheduledRuns = new ScheduledRunsCollection(elementList);
            }

        /// <summary>
        /// Maximum number of observations to pass to the IUploadPlugin.PushData() method.
        /// </summary>
        [ConfigurationProperty("maxItemsPerPush", IsRequired = true, IsKey = false)]
        public uint MaxItemsPerPush
            {
            get { return (uint) this["maxItemsPerPush"]; }
            set { this["maxItemsPerPush"] = value; }
            }

        /// <summary>
        /// A collection of one or more ScheduleRuns elements
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = false, IsKey = false)]
        public ScheduledRunsCollection ScheduledRuns
            {
            get { return this[""] as ScheduledRunsCollection; }
            set { this[""] = value; }
            }
        }

    [ConfigurationCollection(typeof(ScheduledRunsElement), AddItemName = ScheduledRunsElement.TagName, CollectionType = ConfigurationElementCollectionType.AddRemoveClearMap)]
    public class ScheduledRunsCollection : ConfigurationElementCollection
        {
        /// <summary>
        /// Default ctor for ScheduledRunsCollection
        /// </summary>
        public ScheduledRunsCollection()
            {

            }

        /// <summary>
        /// Sets the contents of the collection to contain the given elements.
        /// </summary>
        public ScheduledRunsCollection(System.Collections.Generic.IEnumerable<ScheduledRunsElement> elements)
            {
            foreach (var element in elements)
                {
                BaseAdd(element);
                }
            }

        /// <summary>
        /// Tell .NET configuration how this class/collection was designed to be read/written to the 
        /// App.config file.
        /// </summary>
        public override ConfigurationElementCollectionType CollectionType
            {
            get { return ConfigurationElementCollectionType.BasicMapAlternate; }
            }

        #region ConfigurationElementCollection overrides

        protected override ConfigurationElement CreateNewElement()
            {
            return new ScheduledRunsElement();
            }

        protected override Object GetElementKey(ConfigurationElement element)
            {
            return (ScheduledRunsElement)element;
            }

        protected override string ElementName
            {
            get { return ScheduledRunsElement.TagName; }
            }
        #endregion // ConfigurationElementCollection overrides
        }

    public class ScheduledRunsElement : ConfigurationElement
        {
        internal const String TagName = "scheduledRuns";

        /// <summary>
        /// Default ctor for ScheduledRunsElement. Do not use!
        /// </summary>
        public ScheduledRunsElement()
            {
            }

        /// <summary>
        /// Populates a ScheduledRunsElement with the less configuration-friendly types like TimeSpan.
        /// Used for serializing a list of ScheduleRunsObjects.
        /// </summary>
        public ScheduledRunsElement(ScheduledRuns r)
            {
            DayMask = (uint) r.WeekdayFlags;
            BeginMinute = r.BeginMinute.Amount;
            EndMinute = r.EndMinute.Amount;
            SleepOnIdle = r.SleepOnIdle.Amount;
            DbUtilization = r.DbUtilization;
            }

        /// <summary>
        /// Creates a more friendly ScheduledRuns object from the less configuration-friendly
        /// ScheduledRunsElement() ctor.  Used for deserializing from the App.config file.
        /// </summary>
        public ScheduledRuns ScheduledRuns
            {
            get
                {
                var x = new ScheduledRuns
                    {
                    WeekdayFlags = ((WeekdayFlags) DayMask),
                    BeginMinute = new Minutes(BeginMinute),
                    EndMinute = new Minutes(EndMinute),
                    SleepOnIdle = new Minutes(SleepOnIdle),
                    DbUtilization = DbUtilization
                    };

                return x;
                }
            }

        #pragma warning disable 109

        /// <summary>
        /// Maps to WeekdayFlags enumeration. Specifies the set of days that these queue schedules represent.
        /// </summary>
        [ConfigurationProperty("dayMask", IsRequired = true, IsKey=false)]
        public uint DayMask
            {
            get { return (uint) this["dayMask"]; }
            set { this["dayMask"] = value; }
            }
        
        /// <summary>
        /// How many minutes after midnight that the queue records can be pushed.
        /// </summary>
        [ConfigurationProperty("beginMinute", IsRequired = true)]
        public double BeginMinute
            {
            get { return (double) this["beginMinute"]; }
            set { this["beginMinute"] = value; }
            }

        /// <summary>
        /// How many minutes after midnight that queue records cannot be pushed.
        /// </summary>
        [ConfigurationProperty("endMinute", IsRequired = true)]
        public double EndMinute
            {
            get { return (double) this["endMinute"]; }
            set { this["endMinute"] = value; }
            }

        /// <summary>
        /// How many minutes we should wait before looking for more queue records to publish.
        /// </summary>
        [ConfigurationProperty("sleepOnIdle", IsRequired = true)]
        public double SleepOnIdle
            {
            get { return (double) this["sleepOnIdle"]; }
            set { this["sleepOnIdle"] = value; }
            }

        /// <summary>
        /// Specifies the priority of running IUploadPlugin.PushData() on the analytics database. 1 means high priority
        /// and 10 means low priority.
        /// </summary>
        [ConfigurationProperty("dbUtilization", IsRequired = true)]
        public double DbUtilization
            {
            get { return (double) this["dbUtilization"]; }
            set { this["dbUtilization"] = value; }
            }

        #pragma warning restore 109
        }
        
    public class ScheduledTaskElement : ConfigurationElement
        {
        internal const string TagName = "task";

        /// <summary>
        /// Default ctor for a ScheduledTaskElement. Do not use!
        /// </summary>
        public ScheduledTaskElement()
            {

            }

        /// <summary>
        /// Converts a dictionary of scheduled tasks into a single ScheduledTaskElement which represents
        /// a single key, value pair.
        /// </summary>
        public ScheduledTaskElement(System.Collections.Generic.KeyValuePair<string, System.Collections.Generic.IList<ScheduledRuns>> entry)
            {
            var eleList = entry.Value.Select(s => new ScheduledRunsElement(s)).ToList();

            Name = entry.Key;
            ScheduledRuns = new ScheduledRunsCollection(eleList);
            }

        /// <summary>
        /// Specifies the name of this task. Name is used as the key for TaskSchedules IDictionary
        /// when instantiating a ConfiguredUploadSource: IDictionary.Key
        /// </summary>
        [ConfigurationProperty("name", IsRequired = true)]
        public String Name 
            {
            get { return (string) this["name"]; }
            set { this["name"] = value; }
            }
            
        /// <summary>
        /// Collection of one or more ScheduledRunsElements => IDictionary.Value
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = false, IsKey = false)]
        public ScheduledRunsCollection ScheduledRuns
            {
            get { return this[""] as ScheduledRunsCollection; }
            set { this[""] = value; }
            }
        }

    [ConfigurationCollection(typeof(ScheduledTaskElement), AddItemName = ScheduledTaskElement.TagName, CollectionType = ConfigurationElementCollectionType.AddRemoveClearMap)]
    public class ScheduledTasksCollection : ConfigurationElementCollection
        {
        /// <summary>
        /// Do not use.  Default ctor for ScheduledTasksCollection
        /// </summary>
        public ScheduledTasksCollection()
            {

            }

        public ScheduledTasksCollection(System.Collections.Generic.IEnumerable<ScheduledTaskElement> items)
            {
            foreach (var item in items)
                {
                BaseAdd(item);
                }
            }

        /// <summary>
        /// Tell .NET configuration how this class/collection was designed to be read/written to the 
        /// App.config file.
        /// </summary>
        public override ConfigurationElementCollectionType CollectionType
            {
            get { return ConfigurationElementCollectionType.BasicMapAlternate; }
            }

        #region ConfigurationElementCollection overrides

        protected override ConfigurationElement CreateNewElement()
            {
            return new ScheduledTaskElement();
            }

        protected override Object GetElementKey(ConfigurationElement element)
            {
            return (ScheduledTaskElement)element;
            }

        protected override string ElementName
            {
            get { return ScheduledTaskElement.TagName; }
            }
        #endregion // ConfigurationElementCollection overrides
        }

    /// <summary>
    /// Contains sign-on credentials for authenticating to a UploadService.
    /// </summary>
    public class ServiceAuthenticationElement : ConfigurationElement
        {
        internal const String TagName = "authentication";

        /// <summary>
        /// Uri of the URL associated with the account.
        /// </summary>
        [ConfigurationProperty("uri", IsRequired = true)]
        public Uri Uri
            {
            get { return (Uri) this["uri"]; }
            set { this["uri"] = value; }
            }

        #pragma warning disable 109
        /// <summary>
        /// Optional: Account in clear text. This is done to support testing.  In a locked down production
        /// scenario, Account, Token, and Evidence will all be encrypted.
        /// </summary>
        [ConfigurationProperty("account", IsRequired = false)]
        public String Account
            {
            get { return (String) this["account"]; }
            set { this["account"] = value; }
            }

        /// <summary>
        /// Optional: Token (or password) in clear text. This is done to support testing.  In a locked down 
        /// production scenario, Account, Token, and Evidence will all be encrypted.
        /// </summary>
        [ConfigurationProperty("token", IsRequired = false)]
        public String Token
            {
            get { return (String) this["token"]; }
            set { this["token"] = value; }
            }

        /// <summary>
        /// A JSON string with the two key/value pairs of "Account" and "Token".  In a locked down production
        /// environment, this value will contain the JSON string that has been encrypted with the Windows
        /// Cryptography framework.
        /// </summary>
        [ConfigurationProperty("evidence", IsRequired = false)]
        public String Evidence
            {
            get { return (String) this["evidence"]; }
            set { this["evidence"] = value; }
            }
        #pragma warning restore 109  
        }    
    
    /// <summary>
    /// Serviceable DataApplication ConfigurationSection defined in App.Config.
    /// </summary>
    public class UploadConfigurationSection : ConfigurationSection
        {
        #pragma warning disable 109
        /// <summary>
        /// One of more cloud service definitions
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = false, IsKey = false)]
        public CloudServiceSettingsCollection Services
            {
            get { return this[""] as CloudServiceSettingsCollection; }
            }
        #pragma warning restore 109
        }

    [ConfigurationCollection(typeof(UploadSourceElement), AddItemName = "uploadSource", CollectionType=ConfigurationElementCollectionType.AddRemoveClearMap)]
    public class UploadSourceCollection : ConfigurationElementCollection
        {
        #region ConfigurationElementCollection overrides

        protected override ConfigurationElement CreateNewElement()
            {
            return new UploadSourceElement();
            }

        public void Add(UploadSourceElement element)
            {
            base.BaseAdd(element);
            }

        protected override Object GetElementKey(ConfigurationElement element)
            {
            var elem = (UploadSourceElement) element;
            return elem.Id;
            }

        protected override string ElementName
            {
            get { return "uploadSource"; }
            }

        protected override bool IsElementName(string elementName)
            {
            return (elementName == "uploadSource");
            }
        #endregion // ConfigurationElementCollection overrides

        #pragma warning disable 109    
        public void Remove(Guid sourceId)
            {
            base.BaseRemove(sourceId);
            }
        #pragma warning restore 109
        }

    /// <summary>
    /// A single "uploadSource" xml element defined by the App.config file, with its plugin
    /// configuration, its queue push schedule and other scheduled tasks that the plugin
    /// wants done outside of normal upload times.
    /// </summary>
    public class UploadSourceElement: ConfigurationElement
        {
        internal const string TagName = "uploadSource";
        /// <summary>
        /// Uploadsource Id
        /// </summary>
        [ConfigurationProperty("id", IsRequired = true)]
        public Guid Id
            {
            get { return (Guid) this["id"]; }
            set { this["id"] = value; }
            }

        #pragma warning disable 109
        /// <summary>
        /// Upload Plugin Configuration
        /// </summary>
        [ConfigurationProperty("pluginConfiguration", IsRequired = true)]
        public PluginConfigurationElement PluginConfiguration
            {
            get { return (PluginConfigurationElement) this["pluginConfiguration"]; }
            set { this["pluginConfiguration"] = value; }
            }

        [ConfigurationProperty("queuePushSchedule", IsRequired = true)]
        public ScheduledPushElement QueuePushSchedule
            {
            get { return (ScheduledPushElement) this["queuePushSchedule"]; }
            set { this["queuePushSchedule"] = value; }
            }

        [ConfigurationProperty("taskSchedules", IsRequired = true)]
        public ScheduledTasksCollection ScheduledTasks
            {
            get { return (ScheduledTasksCollection) this["taskSchedules"]; }
            set { this["taskSchedules"] = value; }
            }
        #pragma warning restore 109
        }
    }
