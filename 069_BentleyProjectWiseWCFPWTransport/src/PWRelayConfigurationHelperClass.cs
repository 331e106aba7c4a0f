/*
 * Builds WCF bindings from the system.serviceModel section of a configuration file. The path-based
 * CreateBinding opens the executable's configuration, takes its ServiceModelSectionGroup and
 * passes it on. The other overloads then look up a binding collection by its element name and pick
 * one configured binding from it. They create an empty binding object of the matching type and
 * copy the configured settings onto it. Lookups that find nothing, and configuration element types
 * outside the fixed list, end in an Exception rather than a null return.
 */
using System;
using System.ServiceModel.Configuration;
using System.Configuration;
using System.ServiceModel.Channels;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>
    /// Helpers to create bindings from the service model configuration.
    /// </summary>
    public abstract class PWRelayConfigurationHelperClass
    {
        #region static methods
        /// <summary>
        /// Creates a binding from the configuration file of the given executable.
        /// </summary>
        public static Binding CreateBinding( string bindingName, string bindingConfigurationName, string assemblyLocation )
        {
            // OpenExeConfiguration takes the path of an executable and loads the configuration
            // file that belongs to it, so assemblyLocation must point at that executable and not
            // at the config file itself.
            Configuration config = ConfigurationManager.OpenExeConfiguration( assemblyLocation );
            ServiceModelSectionGroup group = ServiceModelSectionGroup.GetSectionGroup( config );

            return CreateBinding( bindingName, bindingConfigurationName, group );
        }

        /// <summary>
        /// Creates a binding from the first configured binding of the given name.
        /// </summary>
        public static Binding CreateBinding( string bindingName, ServiceModelSectionGroup group )
        {
            // Passing null as the configuration name makes GetBindingConfigurationElement return
            // the first configured binding in the collection.
            return CreateBinding( bindingName, null, group );
        }

        /// <summary>
        /// Creates a binding and applies the named binding configuration to it.
        /// </summary>
        public static Binding CreateBinding( string bindingName, string bindingConfigurationName, ServiceModelSectionGroup group )
        {
            // bindingName is the element name of a binding kind in the configuration, for example
            // netTcpBinding, not the name of one configured binding.
            BindingCollectionElement bindingElementCollection = group.Bindings[bindingName];
            IBindingConfigurationElement configurationElement = GetBindingConfigurationElement( bindingElementCollection, bindingConfigurationName );
            Binding binding = GetBinding( configurationElement );
            // Order matters here: the empty binding is created first, and only then does
            // ApplyConfiguration overwrite its defaults with the values from the configuration
            // element.
            configurationElement.ApplyConfiguration( binding );
            return binding;
        }

        /// <summary>
        /// Finds the binding configuration of the given name, or the first one if no name is given.
        /// </summary>
        public static IBindingConfigurationElement GetBindingConfigurationElement( BindingCollectionElement bindingElementCollection,
                                                                                   string bindingConfigurationName )
        {
            if (bindingElementCollection != null)
            {
                foreach (IBindingConfigurationElement configuredBinding in bindingElementCollection.ConfiguredBindings)
                {
                    // A null or empty name matches the first entry, so with entries "a" and "b"
                    // and no name, "a" is returned; with the name "b", the loop passes over "a"
                    // and returns "b".
                    if (String.IsNullOrEmpty(bindingConfigurationName) || bindingConfigurationName == configuredBinding.Name)
                    {
                        return configuredBinding;
                    }
                }
            }
            // Reached both when the collection is null and when no entry matches; with a null name
            // the message shows empty quotes.
            throw new Exception( string.Format( "Could not find binding configuration \"{0}\"", bindingConfigurationName ) );
        }

        /// <summary>
        /// Creates an empty binding matching the type of the configuration element.
        /// </summary>
        private static Binding GetBinding( IBindingConfigurationElement configurationElement )
        {
            // Each branch maps a configuration element type to a fresh binding of the paired type,
            // which CreateBinding then fills in through ApplyConfiguration; PWBindingElement is
            // the transport's own entry in this mapping.
            if (configurationElement is CustomBindingElement)
            {
                return new CustomBinding();
            }
            if (configurationElement is BasicHttpBindingElement)
            {
                return new System.ServiceModel.BasicHttpBinding();
            }
            if (configurationElement is NetMsmqBindingElement)
            {
                return new System.ServiceModel.NetMsmqBinding();
            }
            if (configurationElement is NetNamedPipeBindingElement)
            {
                return new System.ServiceModel.NetNamedPipeBinding();
            }
            if (configurationElement is NetPeerTcpBindingElement)
            {
                return new System.ServiceModel.NetPeerTcpBinding();
            }
            if (configurationElement is NetTcpBindingElement)
            {
                return new System.ServiceModel.NetTcpBinding();
            }
            if (configurationElement is WSDualHttpBindingElement)
            {
                return new System.ServiceModel.WSDualHttpBinding();
            }
            if (configurationElement is WSHttpBindingElement)
            {
                return new System.ServiceModel.WSHttpBinding();
            }
            if (configurationElement is WSFederationHttpBindingElement)
            {
                return new System.ServiceModel.WSFederationHttpBinding();
            }
            if (configurationElement is PWBindingElement)
            {
                return new PWBinding();
            }
            // Any element type not matched above ends here, so supporting another binding kind
            // means adding a branch before this line.
            throw new Exception( "Unknown or unsupported binding type." );
        }
        #endregion
    }
}
