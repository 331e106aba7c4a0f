/*
 * Defines the configuration schema for relay nodes: a PWRelayConfiguration section holding a
 * RelayNodes collection. Each RelayNode entry pairs a relay URI with a target URI, a binding name,
 * a binding configuration name and an optional token mode. The collection is keyed by relayUri,
 * and every value is read and written through the ConfigurationElement property bag under the
 * attribute names given in the attributes.
 */
using System.Configuration;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>
    /// Configuration Section for a Relay Proxy processor:
    /// 
    /// <PWRelayConfiguration>
    ///   <RelayNodes>
    ///     
    ///   </RelayNodes>
    /// </PWRelayConfiguration>
    /// 
    /// </summary>
    public class PWRelayConfigurationSection : ConfigurationSection
    {
        /// <summary>
        /// Kept internal so that only this assembly refers to the section by this element name.
        /// </summary>
        internal const string ROOT_ELEMENT = "PWRelayConfiguration";

        [ConfigurationProperty( "RelayNodes", IsDefaultCollection = false )]
        public PWRelayConfigurationElementCollection RelayNodes
        {
            get
            {
                // Returns the collection the configuration system builds for the RelayNodes
                // element; the as cast gives null instead of throwing if the stored value has
                // another type.
                return base["RelayNodes"] as PWRelayConfigurationElementCollection;
            }
        }
    }

    /// <summary>
    /// Configuration collection for the Relay target
    /// </summary>
    [ConfigurationCollection( typeof( PWRelayConfigurationElement ), AddItemName = "RelayNode", CollectionType = ConfigurationElementCollectionType.AddRemoveClearMap )]
    public class PWRelayConfigurationElementCollection : ConfigurationElementCollection
    {
        public PWRelayConfigurationElementCollection() : base() { }

        public override ConfigurationElementCollectionType CollectionType
        {
            // AddRemoveClearMap lets the XML use remove and clear elements next to the RelayNode
            // add elements, and matches the type declared in the ConfigurationCollection
            // attribute.
            get { return ConfigurationElementCollectionType.AddRemoveClearMap; }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new PWRelayConfigurationElement();
        }

        protected override object GetElementKey( ConfigurationElement element )
        {
            // Keys each element by its relayUri, so RelayNode entries are told apart only by that
            // attribute and not by their target.
            return ( (PWRelayConfigurationElement)element ).RelayUri;
        }

        public void Add( PWRelayConfigurationElement relayElement )
        {
            this.BaseAdd( relayElement );
        }

        public void Remove( string relayUri )
        {
            this.BaseRemove( relayUri );
        }

        public PWRelayConfigurationElement this[string relayUri]
        {
            get { return (PWRelayConfigurationElement)this.BaseGet( relayUri ); }
        }

        public PWRelayConfigurationElement this[int index]
        {
            get { return (PWRelayConfigurationElement)this.BaseGet( index ); }
        }
    }

    /// <summary>
    /// Configuration element for the Relay target endpoint
    /// </summary>
    public class PWRelayConfigurationElement : ConfigurationElement
    {
        /// <summary>
        /// Required attribute: loading a RelayNode that lacks targetUri, relayUri, binding or
        /// bindingConfiguration raises a configuration error.
        /// </summary>
        [ConfigurationProperty( "targetUri", IsRequired = true )]
        public System.Uri TargetUri
        {
            get { return (System.Uri)this["targetUri"]; }
            set { this["targetUri"] = value; }
        }

        [ConfigurationProperty( "relayUri", IsRequired = true )]
        public System.Uri RelayUri
        {
            get { return (System.Uri)this["relayUri"]; }
            set { this["relayUri"] = value; }
        }

        /// <summary>
        /// binding and bindingConfiguration hold plain strings in the form
        /// PWRelayConfigurationHelperClass.CreateBinding takes as its bindingName and
        /// bindingConfigurationName.
        /// </summary>
        [ConfigurationProperty( "binding", IsRequired = true )]
        public string Binding
        {
            get { return (string)this["binding"]; }
            set { this["binding"] = value; }
        }

        [ConfigurationProperty( "bindingConfiguration", IsRequired = true )]
        public string BindingConfiguration
        {
            get { return (string)this["bindingConfiguration"]; }
            set { this["bindingConfiguration"] = value; }
        }

        [ConfigurationProperty( "tokenMode", IsRequired = false )]
        public TokenMode TokenMode
        {
            get
            {
                try
                {
                    // Any exception while reading or casting the stored value falls back to
                    // TokenMode.None, so this getter does not throw.
                    return (TokenMode)this["tokenMode"];
                }
                catch (System.Exception)
                {
                    return TokenMode.None;
                }
            }
            set { this["tokenMode"] = value; }
        }
    }
}
