using System;
using System.IO;
using System.Reflection;
using DmsApi.Interfaces;

namespace DmsApi
{
    /// <summary>
    /// Creates the DMS provider from its module
    /// </summary>
    public static class ProviderFactory
    {
        /// <summary>
        /// Loads the provider module and creates its provider; throws InvalidOperationException if it is absent
        /// </summary>
        public static IDmsProvider CreateProvider(string modulePath, string typeName)
        {
            if (string.IsNullOrEmpty(modulePath) || !File.Exists(modulePath))
                throw new InvalidOperationException("Dms Provider cannot be found");
            Assembly module = Assembly.LoadFrom(modulePath);
            Type type = module.GetType(typeName, true);
            return (IDmsProvider)Activator.CreateInstance(type);
        }
    }
}
