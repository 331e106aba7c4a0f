/*
 * Hosts plugin types in separate AppDomains and lets the caller work with them through string ids.
 * Load creates a named domain, CreateProxy builds an ObjectProxy inside it and returns an id of
 * the form domain|type, and the remaining methods use both ids to call methods, read or write
 * members, subscribe callbacks or show a WinForms control as a WPF element. Each cross-domain step
 * runs through DoCallBack with a lambda that captures no locals: inputs go in, and results come
 * back, through named slots of the logical CallContext, and the slots are freed afterwards. Calls
 * are expected in the order Load, CreateProxy, the others, then Unload.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting.Messaging;

namespace PWAssemblyHosting
{
    public class PWAppDomainManager
    {
        /// <summary>
        /// Maps domain name to AppDomain, and is filled only in the caller's domain.
        /// </summary>
        private static Dictionary<string, AppDomain> Domains = new Dictionary<string, AppDomain>();
        /// <summary>
        /// Maps domain name to the proxy ids created in it; a list can hold the same id more than
        /// once.
        /// </summary>
        private static Dictionary<string, List<string>> DomainToProxy = new Dictionary<string, List<string>>();
        /// <summary>
        /// Static fields are per AppDomain, so each child domain that runs a callback has its own
        /// copy of this dictionary. It is created lazily inside CreateProxy and stays null in the
        /// caller's domain.
        /// </summary>
        private static Dictionary<string, ObjectProxy> Proxies;

        /// <summary>
        /// Returns domainName on both paths; a name already loaded is reused and the other
        /// arguments are ignored for it.
        /// </summary>
        public string Load(string domainName, string assemblyConfigName, string dir = null)
        {
            if (Domains.ContainsKey(domainName))  
                return domainName;
            
            var path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
           
            // For example, host folder H with dir "plugins" and config "p.config" gives
            // PrivateBinPath H\plugins and configuration file H\plugins\p.config; a null or empty
            // dir uses H itself for both.
            var pluginsDir = string.IsNullOrEmpty(dir) ? path : Path.Combine(path, dir);
            var configPath = Path.Combine(pluginsDir, assemblyConfigName);
            // ApplicationBase stays the host folder so the child domain can load this library,
            // which it needs to run the callbacks; PrivateBinPath adds the plugin folder to
            // probing.
            var appDomainSetup = new AppDomainSetup() { ApplicationBase = path, PrivateBinPath = pluginsDir, ConfigurationFile = configPath };

            Domains.Add(domainName, AppDomain.CreateDomain(domainName, null, appDomainSetup));
            return domainName;

        }

        /// <summary>
        /// Unloading the domain also discards that domain's copy of Proxies; an unknown id is
        /// ignored apart from removing its list.
        /// </summary>
        public void Unload(string domainId)
        {
            if(DomainToProxy != null && Domains != null)
            {
                DomainToProxy.Remove(domainId);
                if (Domains.ContainsKey(domainId))
                {
                    AppDomain.Unload(Domains[domainId]);
                    Domains.Remove(domainId);
                }
            }
        }
        /// <summary>
        /// Precondition: domainId was passed to Load before, otherwise the Domains lookup throws
        /// KeyNotFoundException. The arguments reach the child domain through call context slots,
        /// so they are set before DoCallBack and freed only after it returns.
        /// </summary>
        public string CreateProxy(string domainId, string assemblyName, string proxyName, string pluginsDir = null)
        {
            CallContext.LogicalSetData("AssemblyName", assemblyName);
            CallContext.LogicalSetData("ProxyName", proxyName);
            CallContext.LogicalSetData("PluginsDir", pluginsDir);
            CallContext.LogicalSetData("DomainId", domainId);

            Domains[domainId].DoCallBack(() =>
            {
                string asmName = (string)CallContext.LogicalGetData("AssemblyName");
                string typeName = (string)CallContext.LogicalGetData("ProxyName");
                string dirName = (string)CallContext.LogicalGetData("PluginsDir");
                string domainName = (string)CallContext.LogicalGetData("DomainId");

                // For example, domain "d1" and type "Ns.Widget" give "d1|Ns.Widget", so there is
                // one instance per type per domain.
                var proxyId = domainName + "|" + typeName;
                // Set inside the child domain; logical call context changes made there flow back
                // to the caller, which is how the id is read after DoCallBack.
                CallContext.LogicalSetData("ProxyId", proxyId);
                if (Proxies == null)
                    Proxies = new Dictionary<string, ObjectProxy>();
                // A second request for the same type in the same domain keeps the existing
                // instance and returns the same id.
                if (!Proxies.ContainsKey(proxyId))
                    Proxies.Add(proxyId, new ObjectProxy(asmName, typeName, dirName));
            });
            var prId = (string)CallContext.LogicalGetData("ProxyId");
            if (!DomainToProxy.ContainsKey(domainId))
                DomainToProxy[domainId] = new List<string>();
            // The id is appended even when it is already listed, so repeated CreateProxy calls
            // leave repeats; RemoveProxy's RemoveAll clears all of them.
            DomainToProxy[domainId].Add(prId);
            CallContext.FreeNamedDataSlot("ProxyId");
            CallContext.FreeNamedDataSlot("DomainId");
            CallContext.FreeNamedDataSlot("AssemblyName");
            CallContext.FreeNamedDataSlot("ProxyName");
            CallContext.FreeNamedDataSlot("PluginsDir");
            return prId;
        }

        /// <summary>
        /// Removes the instance from the child domain's Proxies and every copy of the id from that
        /// domain's list; the id travels in the "ProxyId" slot.
        /// </summary>
        public void RemoveProxy(string domainId, string proxyId)
        {
            CallContext.LogicalSetData("ProxyId", proxyId);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("ProxyId");
                Proxies.Remove(key);
            });
            DomainToProxy[domainId].RemoveAll(id => id == proxyId);
            CallContext.FreeNamedDataSlot("ProxyId");
        }
        /// <summary>
        /// The proxy's instance must be a WinForms Control, otherwise the cast inside the callback
        /// throws.
        /// </summary>
        public System.Windows.FrameworkElement GetProxyAsFrameworkElement(string domainId, string proxyId)
        {
            // Uses the lowercase "proxyId" slot, distinct from the "ProxyId" slot used by
            // CreateProxy and RemoveProxy.
            CallContext.LogicalSetData("proxyId", proxyId);        

            Domains[domainId].DoCallBack(()=>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");

                // The WindowsFormsHost is created in the child domain, next to the control, and
                // only its contract crosses the boundary.
                var host = new System.Windows.Forms.Integration.WindowsFormsHost();
                host.Child = (System.Windows.Forms.Control)Proxies[key].Instance;

                // ViewToContractAdapter turns the host into an INativeHandleContract that can
                // cross the domain boundary; ContractToViewAdapter then rebuilds a
                // FrameworkElement on the caller's side.
                var contract = System.AddIn.Pipeline.FrameworkElementAdapters.ViewToContractAdapter(host);
                CallContext.LogicalSetData("UserControl", contract);

            });
  
            var userControlContr = (System.AddIn.Contract.INativeHandleContract)CallContext.LogicalGetData("UserControl");
            var hostElement = System.AddIn.Pipeline.FrameworkElementAdapters.ContractToViewAdapter(userControlContr);
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("UserControl");
            return hostElement;
        }


        /// <summary>
        /// Any return value of the method is dropped. Arguments travel through the call context, so
        /// each must be serializable or a MarshalByRefObject to reach the child domain.
        /// </summary>
        public void Invoke(string domainId, string proxyId, string method, params object[] parameters)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("Parameters", parameters);
            CallContext.LogicalSetData("Method", method);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                Proxies[key].InvokeMethod((string)CallContext.LogicalGetData("Method"),
                (object[])CallContext.LogicalGetData("Parameters"));
            });
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("Method");
            CallContext.FreeNamedDataSlot("Parameters");

        }

        /// <summary>
        /// Same path as Invoke, but the result is stored in the "ret" slot inside the child domain
        /// and read back here, so the returned value must also be able to cross the domain
        /// boundary.
        /// </summary>
        public T Invoke<T>(string domainId, string proxyId, string method, params object[] parameters)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("Parameters", parameters);
            CallContext.LogicalSetData("Method", method);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                CallContext.LogicalSetData("ret", Proxies[key].InvokeMethod<T>((string)CallContext.LogicalGetData("Method"),
                (object[])CallContext.LogicalGetData("Parameters")));
            });
            T ret = (T)CallContext.LogicalGetData("ret");
            CallContext.FreeNamedDataSlot("ret");
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("Method");
            CallContext.FreeNamedDataSlot("Parameters");
            return ret;

        }


        /// <summary>
        /// The conversion to T happens in the child domain; here the slot value is only cast.
        /// </summary>
        public T GetFieldValue<T>(string domainId, string proxyId, string field)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("field", field);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                // The "get_value" slot is shared with GetPropertyValue; each method frees it
                // before returning.
                CallContext.LogicalSetData("get_value", Proxies[key].GetFieldValue<T>((string)CallContext.LogicalGetData("field")));      
            });
            T ret = (T)CallContext.LogicalGetData("get_value");
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("get_value");
            CallContext.FreeNamedDataSlot("field");
            return ret;

        }

        /// <summary>
        /// value is carried in the "value" slot, so it must be serializable or marshaled by
        /// reference; the lambda casts it back to T.
        /// </summary>
        public void SetFieldValue<T>(string domainId, string proxyId, string field, T value)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("field", field);
            CallContext.LogicalSetData("value", value);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                Proxies[key].SetFieldValue<T>((string)CallContext.LogicalGetData("field"),
                    (T)CallContext.LogicalGetData("value"));
            });
            CallContext.FreeNamedDataSlot("proxyId");   
            CallContext.FreeNamedDataSlot("value");
            CallContext.FreeNamedDataSlot("field");

        }
        public T GetPropertyValue<T>(string domainId, string proxyId, string property)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("property", property);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                CallContext.LogicalSetData("get_value", Proxies[key].GetPropertyValue<T>((string)CallContext.LogicalGetData("property")));
            });
            // The value is converted again here with ChangeType after ObjectProxy already
            // converted it in the child domain, so unlike GetFieldValue a value ChangeType cannot
            // handle fails on this side too.
            T ret = (T)Convert.ChangeType(CallContext.LogicalGetData("get_value"), typeof(T));
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("get_value");
            CallContext.FreeNamedDataSlot("property");
            return ret;

        }

        /// <summary>
        /// Same path as SetFieldValue but through the "property" slot; the property needs a setter.
        /// </summary>
        public void SetPropertyValue<T>(string domainId, string proxyId, string property, T value)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("property", property);
            CallContext.LogicalSetData("value", value);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                Proxies[key].SetPropertyValue<T>((string)CallContext.LogicalGetData("property"),
                    (T)CallContext.LogicalGetData("value"));
            });
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("value");
            CallContext.FreeNamedDataSlot("property");
        }

        /// <summary>
        /// Builds a PWAppDomainEvent in the caller's domain; its constructor at once calls
        /// AddListenerDetail, which subscribes the event object's Callback inside the child domain.
        /// The sponsor keeps the event object's remoting lease renewed so the child domain can go
        /// on calling back.
        /// </summary>
        public void AddListener(string domainId, string proxyId, string methodName, Action callback)
        {
            PWAppDomainEvent appDomainEvent = new PWAppDomainEvent(domainId, proxyId, callback, methodName, AddListenerDetail);
            RemotingSponsor sponsor = new RemotingSponsor(appDomainEvent);

            // The sponsor's constructor has already registered itself on this same lease, so this
            // registers it a second time.
            var lifetime = (System.Runtime.Remoting.Lifetime.ILease)(System.Runtime.Remoting.RemotingServices.GetLifetimeService(appDomainEvent));
            lifetime.Register(sponsor);
        }
        /// <summary>
        /// Same flow as the parameterless overload for a callback with one argument of type T,
        /// which must be able to cross domains.
        /// </summary>
        public void AddListener<T>(string domainId, string proxyId, string methodName, Action<T> callback)
        {
            PWAppDomainEvent<T> appDomainEvent = new PWAppDomainEvent<T>(domainId, proxyId, callback, methodName, AddListenerDetail<T>); 
            RemotingSponsor sponsor = new RemotingSponsor(appDomainEvent);

            var lifetime = (System.Runtime.Remoting.Lifetime.ILease)(System.Runtime.Remoting.RemotingServices.GetLifetimeService(appDomainEvent));
            lifetime.Register(sponsor);
        }

        /// <summary>
        /// Same flow for a callback with two arguments.
        /// </summary>
        public void AddListener<T,U>(string domainId, string proxyId, string methodName, Action<T, U> callback)
        {
            PWAppDomainEvent<T,U> appDomainEvent = new PWAppDomainEvent<T,U>(domainId, proxyId, callback, methodName, AddListenerDetail<T, U>);
            RemotingSponsor sponsor = new RemotingSponsor(appDomainEvent);

            var lifetime = (System.Runtime.Remoting.Lifetime.ILease)(System.Runtime.Remoting.RemotingServices.GetLifetimeService(appDomainEvent));
            lifetime.Register(sponsor);
        }

        /// <summary>
        /// Same flow for a callback with three arguments.
        /// </summary>
        public void AddListener<T, U, V>(string domainId, string proxyId, string methodName, Action<T, U, V> callback)
        {
            PWAppDomainEvent<T, U, V> appDomainEvent = new PWAppDomainEvent<T, U, V>(domainId, proxyId, callback, methodName, AddListenerDetail<T, U, V>);
            RemotingSponsor sponsor = new RemotingSponsor(appDomainEvent);

            var lifetime = (System.Runtime.Remoting.Lifetime.ILease)(System.Runtime.Remoting.RemotingServices.GetLifetimeService(appDomainEvent));
            lifetime.Register(sponsor);
        }

        /// <summary>
        /// Runs in the caller's domain. The delegate in the "Callback" slot points at a
        /// PWAppDomainEvent, a MarshalByRefObject, so in the child domain it targets a remoting
        /// proxy and each invocation runs back in the caller's domain.
        /// </summary>
        private void AddListenerDetail(string domainId, string proxyId, string methodName, Action callback)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("Callback", callback);
            CallContext.LogicalSetData("Method", methodName);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                // Hands the callback to the named method of the instance, which must accept an
                // Action as its single parameter.
                Proxies[key].Subscribe((Action)CallContext.LogicalGetData("Callback"),
                (string)CallContext.LogicalGetData("Method"));
            });
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("Method");
            CallContext.FreeNamedDataSlot("Callback");
        }

        /// <summary>
        /// Generic counterpart for Action&lt;T&gt;, passed to Subscribe&lt;T&gt;.
        /// </summary>
        private void AddListenerDetail<T>(string domainId, string proxyId, string methodName, Action<T> callback)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("Callback", callback);
            CallContext.LogicalSetData("Method", methodName);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                Proxies[key].Subscribe<T>((Action<T>)CallContext.LogicalGetData("Callback"),
                (string)CallContext.LogicalGetData("Method"));
            });
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("Method");
            CallContext.FreeNamedDataSlot("Callback");
        }

        /// <summary>
        /// Generic counterpart for Action&lt;T, U&gt;.
        /// </summary>
        private void AddListenerDetail<T, U>(string domainId, string proxyId, string methodName, Action<T,U> callback)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("Callback", callback);
            CallContext.LogicalSetData("Method", methodName);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                Proxies[key].Subscribe<T,U>((Action<T, U>)CallContext.LogicalGetData("Callback"),
                (string)CallContext.LogicalGetData("Method"));
            });
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("Method");
            CallContext.FreeNamedDataSlot("Callback");
        }
        /// <summary>
        /// Generic counterpart for Action&lt;T, U, V&gt;.
        /// </summary>
        private void AddListenerDetail<T, U, V>(string domainId, string proxyId, string methodName, Action<T, U, V> callback)
        {
            CallContext.LogicalSetData("proxyId", proxyId);
            CallContext.LogicalSetData("Callback", callback);
            CallContext.LogicalSetData("Method", methodName);

            Domains[domainId].DoCallBack(() =>
            {
                string key = (string)CallContext.LogicalGetData("proxyId");
                Proxies[key].Subscribe<T, U, V>((Action<T, U, V>)CallContext.LogicalGetData("Callback"),
                (string)CallContext.LogicalGetData("Method"));
            });
            CallContext.FreeNamedDataSlot("proxyId");
            CallContext.FreeNamedDataSlot("Method");
            CallContext.FreeNamedDataSlot("Callback");
        }
    }

    /// <summary>
    /// Holds the caller's callback and offers Callback as the delegate subscribed in the child
    /// domain. As a MarshalByRefObject it is passed by reference, so Callback called from the child
    /// domain runs action in the domain that created this object.
    /// </summary>
    [Serializable]
    public class PWAppDomainEvent : MarshalByRefObject
    {
        private Action action;
        public PWAppDomainEvent(string appDomainId, string proxyId, Action a, string methodName,
            Action<string, string, string, Action> addListenerAction)
        {
            action = a;  
            // Subscription happens during construction, so the object is already wired when the
            // constructor returns.
            addListenerAction(appDomainId, proxyId, methodName, Callback);

        }

        private void Callback()
        {
            action();
        }
    }

    /// <summary>
    /// Same as the parameterless event class for callbacks with one argument.
    /// </summary>
    [Serializable]
    public class PWAppDomainEvent<T> : MarshalByRefObject
    {
        private Action<T> action;
        public PWAppDomainEvent(string appDomainId, string proxyId, Action<T> a, string methodName,
            Action<string, string, string, Action<T>> addListenerAction)
        {
            action = a;
            addListenerAction(appDomainId, proxyId, methodName, Callback);
        }

        private void Callback(T arg)
        {
            action(arg);
        }

    }

    /// <summary>
    /// Same pattern for two arguments.
    /// </summary>
    [Serializable]
    public class PWAppDomainEvent<T, U> : MarshalByRefObject
    {
        private Action<T,U> action;
        public PWAppDomainEvent(string appDomainId, string proxyId, Action<T,U> a, string methodName,
            Action<string, string, string, Action<T,U>> addListenerAction)
        {
            action = a;    
            addListenerAction(appDomainId, proxyId, methodName, Callback);
        }

        private void Callback(T arg1, U arg2)
        {
            action(arg1, arg2);
        }

    }

    /// <summary>
    /// Same pattern for three arguments.
    /// </summary>
    [Serializable]
    public class PWAppDomainEvent<T, U, V> : MarshalByRefObject
    {
        private Action<T, U, V> action;
        public PWAppDomainEvent(string appDomainId, string proxyId, Action<T, U, V> a, string methodName,
            Action<string, string, string, Action<T, U, V>> addListenerAction)
        {
            action = a;     
            addListenerAction(appDomainId, proxyId, methodName, Callback);
        }

        private void Callback(T arg1, U arg2, V arg3)
        {
            action(arg1, arg2, arg3);
        }

    }
}
