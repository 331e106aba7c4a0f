// Stand-in for the extension directory of the maker's EC framework (the host that loads the EC plug-ins): finds the
// [ECExtension] classes of a plug-in assembly (public or not, with a parameterless constructor), makes each that is a
// provider or an event hook handler, registers each provider with its service and each handler with the event hooks,
// then raises the directory's INITIALIZE event.
using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.EC.Persistence;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECSystem.Repository;

namespace Bentley.ECSystem.Extensibility
{
    public static class ExtensionDirectory
    {
        private static readonly List<Assembly> s_loaded = new List<Assembly>();

        /// <summary>What the directory makes of an extension class: the providers of the services and the event hook handlers.</summary>
        private static readonly Type[] s_kinds = { typeof(RepositoryConnectionProvider), typeof(PersistenceProvider), typeof(NavigationProvider),
            typeof(ImageProvider), typeof(ViewProvider), typeof(ContentProvider), typeof(IEventHookHandler) };

        /// <summary>The [ECExtension] classes of an assembly that can be made: public or not, with a parameterless constructor.</summary>
        private static IEnumerable<Type> Extensions(Assembly assembly)
        {
            foreach (Type type in assembly.GetTypes())
            {
                if (!type.IsAbstract && type.IsDefined(typeof(ECExtensionAttribute), false)
                    && null != type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, Type.EmptyTypes, null))
                    yield return type;
            }
        }

        /// <summary>
        /// Loads the extensions of an assembly into the DMS server's EC host: its repository connection and persistence
        /// providers, which a client reaches through the remote service proxies.
        /// </summary>
        public static void LoadIntoServerHost(Assembly assembly)
        {
            foreach (Type type in Extensions(assembly))
            {
                if (typeof(RepositoryConnectionProvider).IsAssignableFrom(type))
                    RepositoryConnectionService.RegisterServerProvider((RepositoryConnectionProvider)Activator.CreateInstance(type, true));
                else if (typeof(PersistenceProvider).IsAssignableFrom(type))
                    PersistenceService.RegisterServerProvider((PersistenceProvider)Activator.CreateInstance(type, true));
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
            foreach (Type type in Extensions(assembly))
            {
                if (!Array.Exists(s_kinds, kind => kind.IsAssignableFrom(type)))
                    continue;
                object extension = Activator.CreateInstance(type, true);
                if (extension is RepositoryConnectionProvider)
                    RepositoryConnectionService.RegisterProvider((RepositoryConnectionProvider)extension);
                if (extension is PersistenceProvider)
                    PersistenceService.RegisterProvider((PersistenceProvider)extension);
                if (extension is NavigationProvider)
                    NavigationService.RegisterProvider((NavigationProvider)extension);
                if (extension is ImageProvider)
                    ImageService.RegisterProvider((ImageProvider)extension);
                if (extension is ViewProvider)
                    ViewService.RegisterProvider((ViewProvider)extension);
                if (extension is ContentProvider)
                    ContentService.RegisterProvider((ContentProvider)extension);
                if (extension is IEventHookHandler)
                    EventHookManager.RegisterHandler((IEventHookHandler)extension);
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
