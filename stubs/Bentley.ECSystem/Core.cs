// Stand-in for the maker's Bentley.ECSystem library (not served): typed keys, plug-in identifiers, pageable result
// containers and policies, as the EC plug-ins call them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Bentley.Collections;
using Bentley.ECObjects.Instance;

namespace Bentley.ECSystem
{
    /// <summary>Identifies an instance: type system, schema, class and instance id.</summary>
    public class ECTypedKey : ECKey
    {
        /// <summary>The key of an instance of the EC object model.</summary>
        public ECTypedKey(Bentley.ECObjects.Instance.IECInstance instance)
            : this("ECObjects", instance.ClassDefinition.Schema?.Name, instance.ClassDefinition.Name, instance.InstanceId)
        {
        }

        public ECTypedKey(string typeSystem, string schemaName, string className, string instanceId)
        {
            TypeSystem = typeSystem;
            SchemaName = schemaName;
            ClassName = className;
            InstanceId = instanceId;
        }

        /// <summary>A key of a type system without schemas (such as the GUI's own node types).</summary>
        public ECTypedKey(string typeSystem, string className, string instanceId)
            : this(typeSystem, null, className, instanceId)
        {
        }

        public string TypeSystem { get; }
        public string SchemaName { get; }
        public override string ClassName { get; }
        public override string InstanceId { get; }

        public override bool Equals(object obj)
        {
            ECTypedKey other = obj as ECTypedKey;
            return other != null && other.TypeSystem == TypeSystem && other.SchemaName == SchemaName
                && other.ClassName == ClassName && other.InstanceId == InstanceId;
        }

        public override int GetHashCode() => ToString().GetHashCode();

        public override string ToString() => string.Format("{0}:{1}:{2}:{3}", TypeSystem, SchemaName, ClassName, InstanceId);
    }

    /// <summary>Id and name of an EC plug-in.</summary>
    public class ECPluginIdentifier
    {
        public ECPluginIdentifier(string ecPluginId, string name)
        {
            ECPluginID = ecPluginId;
            Name = name;
        }

        public string ECPluginID { get; }
        public string Name { get; }
    }

    /// <summary>Supplies the items of a pageable container.</summary>
    public interface IPageableContainerDataSupplier<T>
    {
        IEnumerable<T> Items { get; }
        Dictionary<string, bool> Flags { get; }
    }

    public static class PageableContainerDataSupplierExtensions
    {
        extension<T>(IPageableContainerDataSupplier<T> supplier)
        {
            /// <summary>The page size of a supplier: all its items in one page.</summary>
            public int DefaultPageSize => Math.Max(1, supplier.Items.Count());
        }
    }

    /// <summary>Hands on the items of an enumeration, in order.</summary>
    public class ForwardCursorDataSupplier<T> : IPageableContainerDataSupplier<T>, IDisposable
    {
        private readonly IEnumerable<T> m_items;
        private readonly IDisposable m_owner;
        private Dictionary<string, bool> m_flags;

        public ForwardCursorDataSupplier(IEnumerable<T> items)
        {
            m_items = items;
        }

        public ForwardCursorDataSupplier(IEnumerable<T> items, IDisposable owner)
        {
            m_items = items;
            m_owner = owner;
        }

        public IEnumerable<T> Items => m_items;
        public Dictionary<string, bool> Flags => m_flags ?? (m_flags = new Dictionary<string, bool>());

        public void Dispose()
        {
            m_owner?.Dispose();
        }
    }

    /// <summary>Items read page by page from a supplier.</summary>
    public class PageableContainer<T> : IDisposable, IEnumerable<T>
    {
        private readonly List<T> m_items;
        private readonly IPageableContainerDataSupplier<T> m_supplier;

        public PageableContainer(object owner, int count, int pageSize, IPageableContainerDataSupplier<T> supplier)
        {
            Owner = owner;
            PageSize = pageSize;
            m_supplier = supplier;
            m_items = supplier == null ? new List<T>() : new List<T>(supplier.Items);
        }

        public object Owner { get; }
        public int PageSize { get; }
        public int Count => m_items.Count;
        public IEnumerable<T> ElementsInAllPages => m_items;
        public T this[int index] => m_items[index];
        public T GetElement(int index) => m_items[index];
        public Dictionary<string, bool> Flags => m_supplier?.Flags ?? new Dictionary<string, bool>();

        public IEnumerator<T> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
            (m_supplier as IDisposable)?.Dispose();
        }
    }

    public enum ECPolicyEnforcement
    {
        None,
        MergeWithLowerPolicyEnforcement,
        OverrideLowerPolicyEnforcement,
    }

    /// <summary>Whether a feature is supported.</summary>
    public class PolicyAssertion
    {
        public PolicyAssertion(bool supported)
        {
            Supported = supported;
        }

        public bool Supported { get; }
    }

    /// <summary>A set of named policy assertions.</summary>
    public class ServicePolicy
    {
        private readonly Dictionary<string, PolicyAssertion> m_assertions = new Dictionary<string, PolicyAssertion>();

        public ServicePolicy(ECPolicyEnforcement enforcement = ECPolicyEnforcement.MergeWithLowerPolicyEnforcement)
        {
            PolicyEnforcement = enforcement;
        }

        public ECPolicyEnforcement PolicyEnforcement { get; set; }
        public bool ContainsAssertionValue(string name) => m_assertions.ContainsKey(name);

        public PolicyAssertion GetAssertionValue(string name)
        {
            PolicyAssertion value;
            return m_assertions.TryGetValue(name, out value) ? value : null;
        }

        public bool TryGetAssertionValue(string name, out PolicyAssertion value) => m_assertions.TryGetValue(name, out value);

        public void SetAssertionValue(string name, PolicyAssertion value)
        {
            m_assertions[name] = value;
        }

        /// <summary>Takes the other policy's assertions that this one has not set.</summary>
        public void AcquireOptInPolicyAssertions(ServicePolicy other)
        {
            if (other == null)
                return;
            foreach (KeyValuePair<string, PolicyAssertion> assertion in other.m_assertions)
            {
                if (!m_assertions.ContainsKey(assertion.Key))
                    m_assertions[assertion.Key] = assertion.Value;
            }
        }
    }
}

namespace Bentley.ECObjects.Instance
{
    /// <summary>Identifies an instance by its class and id.</summary>
    public class ECKey
    {
        private readonly string m_className;
        private readonly string m_instanceId;

        protected ECKey()
        {
        }

        public ECKey(IECInstance instance)
        {
            m_className = instance.ClassDefinition.Name;
            m_instanceId = instance.InstanceId;
        }

        public virtual string ClassName => m_className;
        public virtual string InstanceId => m_instanceId;

        public override bool Equals(object obj)
        {
            ECKey other = obj as ECKey;
            return other != null && other.GetType() == GetType() && other.ClassName == ClassName && other.InstanceId == InstanceId;
        }

        public override int GetHashCode() => (ClassName + ":" + InstanceId).GetHashCode();
    }
}

namespace Bentley.ECSystem.Session
{
    using System.Globalization;

    /// <summary>A client's session: its culture and the named values that services keep for it.</summary>
    public class ECSession : NamedValueContainer
    {
        public ECSession()
        {
            UICulture = CultureInfo.CurrentUICulture;
            SessionID = Guid.NewGuid().ToString();
        }

        public string SessionID { get; }
        public CultureInfo UICulture { get; set; }
        public bool Expired { get; set; }
    }

    /// <summary>The events of a session's end: closed by its client, or expired.</summary>
    public static class SessionEvent
    {
        public const string APPLICATION = "Bentley.ECSystem.Session.SessionEvent";
        public const int SESSIONCLOSING = 0;
        public const int SESSIONEXPIRED = 1;
    }

    /// <summary>The arguments of the SESSIONCLOSING event.</summary>
    public class SessionClosingEvent
    {
        public SessionClosingEvent(ECSession session)
        {
            Session = session;
        }

        public ECSession Session { get; }
    }

    /// <summary>The arguments of the SESSIONEXPIRED event, raised before the session's values are dropped.</summary>
    public class SessionExpiredPreEvent
    {
        public SessionExpiredPreEvent(ECSession session)
        {
            Session = session;
        }

        public ECSession Session { get; }
    }
}

namespace Bentley.ECSystem.Extensibility
{
    /// <summary>Marks a class that the EC framework finds and loads as an extension.</summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public class ECExtensionAttribute : Attribute
    {
        /// <summary>The extension's name, version, and the interfaces that the framework dispatches to it.</summary>
        public string Name { get; set; }
        public double Version { get; set; }
        public string[] DispatcherImplementedInterfaces { get; set; }
    }

    /// <summary>A class that the framework calls back on the events of the applications it names.</summary>
    public interface IEventHookHandler
    {
        string[] ApplicationTypes { get; }
        bool EventCallback(string application, int hookCode, object args, ref int returnCode);
    }

    /// <summary>An event that an extension raises to the others.</summary>
    public abstract class ECEvent
    {
        public abstract string Application { get; }
        public abstract int EventCode { get; }
    }

    /// <summary>
    /// The framework's event hooks: hands an event to each registered handler whose application types name it.
    /// </summary>
    public static class EventHookManager
    {
        private static readonly List<IEventHookHandler> s_handlers = new List<IEventHookHandler>();

        /// <summary>Registers a handler, as the framework does for each [ECExtension] event hook handler it loads.</summary>
        public static void RegisterHandler(IEventHookHandler handler)
        {
            lock (s_handlers)
            {
                if (!s_handlers.Contains(handler))
                    s_handlers.Add(handler);
            }
        }

        /// <summary>Raises an event; returns false where a handler ended it (when the caller allows that).</summary>
        public static bool TriggerEvent(string application, int hookCode, object args, bool allowCancel)
        {
            IEventHookHandler[] handlers;
            lock (s_handlers)
                handlers = s_handlers.ToArray();
            int returnCode = 0;
            foreach (IEventHookHandler handler in handlers)
            {
                if (Array.IndexOf(handler.ApplicationTypes ?? new string[0], application) < 0)
                    continue;
                if (!handler.EventCallback(application, hookCode, args, ref returnCode) && allowCancel)
                    return false;
            }
            return true;
        }
    }

    /// <summary>The hook codes that every application's events share.</summary>
    public enum EventHooks
    {
        Shutdown = -1,
    }

    /// <summary>The event of the extension directory: extensions are initialised and uninitialised.</summary>
    public static class ExtensionDirectoryEvent
    {
        public const string APPLICATION = "Bentley.ECSystem.Extensibility.ExtensionDirectoryEvent";
        public const int INITIALIZE = 0;
        public const int UNINITIALIZE = 1;
    }
}

namespace Bentley.ECSystem.Operations
{
    /// <summary>An operation that a persistence service executes on instances.</summary>
    [Serializable]
    public abstract class ECOperation
    {
        /// <summary>Whether a provider that does not support the operation passes over it rather than failing.</summary>
        public bool IgnoreIfNotSupported { get; set; }
    }

    /// <summary>Controls a batch of operations: whether it stops at the first error.</summary>
    public class BatchExecutionController<T>
    {
        public BatchExecutionController(bool stopOnError)
        {
            StopOnError = stopOnError;
        }

        public bool StopOnError { get; }

        /// <summary>Whether a result is raised for the items that succeed too.</summary>
        public bool RaiseOnSuccessResult { get; set; }

        /// <summary>Set to end the batch at the next item.</summary>
        public bool Canceled { get; set; }

        /// <summary>Raised with the result of each item of the batch.</summary>
        public event EventHandler<ExecutionResultAvailableEventArgs<T>> ExecutionResultAvailable;

        public void ReportResult(T item, Exception error)
        {
            RaiseExecutionResultAvailable(new ExecutionResult<T>(item, error));
        }

        /// <summary>Hands a result to the listeners; a failure ends a batch that stops on errors.</summary>
        public void RaiseExecutionResultAvailable(ExecutionResult<T> result)
        {
            ExecutionResultAvailable?.Invoke(this, new ExecutionResultAvailableEventArgs<T>(result));
            if (result.Error != null && StopOnError)
                throw new BatchExecutionTerminatedException(result.Error);
        }

        public void ThrowIfCanceled()
        {
            if (Canceled)
                throw new BatchExecutionTerminatedException(null);
        }
    }

    /// <summary>A batch that ended before its last item.</summary>
    public class BatchExecutionTerminatedException : Exception
    {
        public BatchExecutionTerminatedException(Exception innerException)
            : base("The batch execution was terminated", innerException)
        {
        }

        public BatchExecutionTerminatedException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }

    /// <summary>The error of one operation of a sequence.</summary>
    public class ExecutionError
    {
        public ExecutionError(int operationIndex, Exception exception)
        {
            OperationIndex = operationIndex;
            Exception = exception;
        }

        public int OperationIndex { get; }
        public Exception Exception { get; }
    }

    /// <summary>An operation of a sequence that a provider does not support.</summary>
    public class OperationNotSupportedException : Exception
    {
        public OperationNotSupportedException(string message, IList<ECOperation> operationSequence, int operationIndex)
            : base(message)
        {
            OperationIndex = operationIndex;
        }

        public int OperationIndex { get; }
    }

    /// <summary>The outcome for one item of a batch: the error, if it failed.</summary>
    public class ExecutionResult<T>
    {
        public ExecutionResult(T item, Exception error)
        {
            Item = item;
            Error = error;
        }

        /// <summary>The success of the operations on an item, reported by a plug-in.</summary>
        public ExecutionResult(IList<ECOperation> operations, T item, string pluginId)
            : this(item, null)
        {
            Operations = operations;
            PluginId = pluginId;
        }

        /// <summary>The failure of one operation of a sequence on an item, reported by a plug-in.</summary>
        public ExecutionResult(IList<ECOperation> operations, T item, ExecutionError error, string pluginId)
            : this(item, error?.Exception)
        {
            Operations = operations;
            PluginId = pluginId;
            ExecutionError = error;
        }

        public T Item { get; }
        public Exception Error { get; }
        public IList<ECOperation> Operations { get; }
        public string PluginId { get; }
        public ExecutionError ExecutionError { get; }
    }

    public class ExecutionResultAvailableEventArgs<T> : EventArgs
    {
        public ExecutionResultAvailableEventArgs(ExecutionResult<T> result)
        {
            Result = result;
        }

        public ExecutionResult<T> Result { get; }
    }
}
