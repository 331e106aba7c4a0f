// Stand-in for the extension directory of the maker's EC framework (the host that loads the EC plug-ins): finds the
// [ECExtension] classes of a plug-in assembly that a host can make (public, with a public parameterless constructor),
// registers each provider with its service and each event hook handler with the event hooks, then raises the
// directory's INITIALIZE event.
using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.EC.Persistence;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.ECSystem.Repository;

namespace Bentley.ECSystem.Extensibility
{
    public static class ExtensionDirectory
    {
        private static readonly List<Assembly> s_loaded = new List<Assembly>();

        /// <summary>
        /// Loads the extensions of an assembly into the DMS server's EC host: its repository connection and persistence
        /// providers, which a client reaches through the remote service proxies.
        /// </summary>
        public static void LoadIntoServerHost(Assembly assembly)
        {
            foreach (Type type in assembly.GetTypes())
            {
                if (!type.IsPublic || type.IsAbstract || null == type.GetConstructor(Type.EmptyTypes) || !type.IsDefined(typeof(ECExtensionAttribute), false))
                    continue;
                if (typeof(RepositoryConnectionProvider).IsAssignableFrom(type))
                    RepositoryConnectionService.RegisterServerProvider((RepositoryConnectionProvider)Activator.CreateInstance(type));
                else if (typeof(PersistenceProvider).IsAssignableFrom(type))
                    PersistenceService.RegisterServerProvider((PersistenceProvider)Activator.CreateInstance(type));
            }
        }

        /// <summary>Loads the extensions of an assembly (once); returns the objects made.</summary>
        public static IList<object> Load(Assembly assembly)
        {
            List<object> extensions = new List<object>();
            lock (s_loaded)
            {
                if (s_loaded.Contains(assembly))
                    return extensions;
                s_loaded.Add(assembly);
            }
            foreach (Type type in assembly.GetTypes())
            {
                if (!type.IsPublic || type.IsAbstract || null == type.GetConstructor(Type.EmptyTypes)
                    || !type.IsDefined(typeof(ECExtensionAttribute), false))
                    continue;
                object extension = Activator.CreateInstance(type);
                bool used = false;
                if (extension is RepositoryConnectionProvider)
                {
                    RepositoryConnectionService.RegisterProvider((RepositoryConnectionProvider)extension);
                    used = true;
                }
                if (extension is PersistenceProvider)
                {
                    PersistenceService.RegisterProvider((PersistenceProvider)extension);
                    used = true;
                }
                if (extension is NavigationProvider)
                {
                    NavigationService.RegisterProvider((NavigationProvider)extension);
                    used = true;
                }
                if (extension is ImageProvider)
                {
                    ImageService.RegisterProvider((ImageProvider)extension);
                    used = true;
                }
                if (extension is IEventHookHandler)
                {
                    EventHookManager.RegisterHandler((IEventHookHandler)extension);
                    used = true;
                }
                if (used)
                    extensions.Add(extension);
            }
            foreach (object extension in extensions)
            {
                IEventHookHandler handler = extension as IEventHookHandler;
                int returnCode = 0;
                if (null != handler && Array.IndexOf(handler.ApplicationTypes ?? new string[0], ExtensionDirectoryEvent.APPLICATION) >= 0)
                    handler.EventCallback(ExtensionDirectoryEvent.APPLICATION, ExtensionDirectoryEvent.INITIALIZE, null, ref returnCode);
            }
            return extensions;
        }
    }
}
