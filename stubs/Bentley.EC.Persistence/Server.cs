// More of the stand-in for the maker's Bentley.EC.Persistence library (not served), as the DMS server extension (109)
// calls it: the policies a persistence provider reports, change sets, the persistence operations, and the local file
// store of backing files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem;
using Bentley.EC.Persistence.Operations;

namespace Bentley.EC.Persistence
{
    public class QueryBackedPolicyAssertion : PolicyAssertion
    {
        public QueryBackedPolicyAssertion(bool supported) : base(supported) { }
    }

    public class FileBackedPolicyAssertion : PolicyAssertion
    {
        public FileBackedPolicyAssertion(bool supported) : base(supported) { }
    }

    public class LockablePolicyAssertion : PolicyAssertion
    {
        public LockablePolicyAssertion(bool supported) : base(supported) { }
    }

    public class MonikerPolicyAssertion : PolicyAssertion
    {
        public MonikerPolicyAssertion(bool supported) : base(supported) { }
    }

    public partial class PersistenceServicePolicy
    {
        /// <summary>The names of the assertions that a persistence provider answers.</summary>
        public static class PolicyAssertionNames
        {
            public const string AssignsIDsOnInsert = "AssignsIDsOnInsert";
            public const string Deleteable = "Deleteable";
            public const string ECQueryBackable = "ECQueryBackable";
            public const string FileBackable = "FileBackable";
            public const string Insertable = "Insertable";
            public const string Lockable = "Lockable";
            public const string RequiresOwnSchemas = "RequiresOwnSchemas";
            public const string SchemaImport = "SchemaImport";
            public const string Selectable = "Selectable";
            public const string SelectablePolymorphically = "SelectablePolymorphically";
            public const string SortableQueries = "SortableQueries";
            public const string StreamBackable = "StreamBackable";
            public const string SupportsMaxResults = "SupportsMaxResults";
            public const string SupportsMonikers = "SupportsMonikers";
            public const string SupportsMultipleSearchClasses = "SupportsMultipleSearchClasses";
            public const string Updateable = "Updateable";
        }

        public PolicyAssertion ECQueryBackable { get => GetAssertionValue(PolicyAssertionNames.ECQueryBackable); set => SetAssertionValue(PolicyAssertionNames.ECQueryBackable, value); }
        public PolicyAssertion FileBackable { get => GetAssertionValue(PolicyAssertionNames.FileBackable); set => SetAssertionValue(PolicyAssertionNames.FileBackable, value); }
        public PolicyAssertion StreamBackable { get => GetAssertionValue(PolicyAssertionNames.StreamBackable); set => SetAssertionValue(PolicyAssertionNames.StreamBackable, value); }
        public PolicyAssertion Lockable { get => GetAssertionValue(PolicyAssertionNames.Lockable); set => SetAssertionValue(PolicyAssertionNames.Lockable, value); }
        public PolicyAssertion SupportsMonikers { get => GetAssertionValue(PolicyAssertionNames.SupportsMonikers); set => SetAssertionValue(PolicyAssertionNames.SupportsMonikers, value); }
    }

    public enum ChangeSetElementState { Unchanged, Inserted, Modified, Deleted }

    public partial class ChangeSet
    {
        private readonly Dictionary<IECInstance, ChangeSetElementState> m_states = new Dictionary<IECInstance, ChangeSetElementState>();

        /// <summary>Adds an instance in the state given.</summary>
        public void Add(IECInstance instance, ChangeSetElementState state)
        {
            if (!Contains(instance))
                Add(instance);
            m_states[instance] = state;
        }

        public ChangeSetElementState GetState(IECInstance instance)
        {
            ChangeSetElementState state;
            return m_states.TryGetValue(instance, out state) ? state : ChangeSetElementState.Unchanged;
        }

        /// <summary>The values of a modified instance: those that are set.</summary>
        public IEnumerator GetChangedPropertiesEnumerator(IECInstance instance)
        {
            foreach (Bentley.ECObjects.Schema.IECProperty property in instance.ClassDefinition)
            {
                IECPropertyValue value = instance.GetPropertyValue(property.Name);
                if (value != null)
                    yield return value;
            }
        }
    }

    /// <summary>Where a retrieved file of an instance lies: its plug-in, its path below the working directory, and when the repository's copy was last changed.</summary>
    [Serializable]
    public class FileBackedDescriptor
    {
        public FileBackedDescriptor(string pluginId, string relativePath, DateTime lastUpdateTime)
        {
            PluginId = pluginId;
            RelativePath = relativePath;
            LastUpdateTime = lastUpdateTime;
        }

        public string PluginId { get; }
        public string RelativePath { get; }
        public DateTime LastUpdateTime { get; }
    }

    /// <summary>A stream from which a retrieved file of an instance is read.</summary>
    public class StreamBackedDescriptor
    {
        public StreamBackedDescriptor(Stream stream, string fileName, long size, DateTime lastUpdateTime)
        {
            Stream = stream;
            FileName = fileName;
            Size = size;
            LastUpdateTime = lastUpdateTime;
        }

        public Stream Stream { get; }
        public string FileName { get; }
        public long Size { get; }
        public DateTime LastUpdateTime { get; }
    }

    public enum LockState { None, Locked }

    /// <summary>The lock an instance holds in its repository.</summary>
    [Serializable]
    public class LockDescriptor
    {
        public LockDescriptor(string pluginId, LockState currentState)
        {
            PluginId = pluginId;
            CurrentState = currentState;
        }

        public string PluginId { get; }
        public LockState CurrentState { get; }
    }
}

namespace Bentley.EC.Persistence.Operations
{
    public partial class PersistenceOperation
    {
        public static readonly InsertOperation Insert = new InsertOperation();
        public static readonly UpdateOperation Update = new UpdateOperation();
        public static readonly DeleteOperation Delete = new DeleteOperation();
    }

    [Serializable]
    public class InsertOperation : PersistenceOperation
    {
        public bool InsertOrUpdateRelatedInstances { get; set; }
    }

    public partial class UpdateOperation
    {
        public bool InsertOrUpdateRelatedInstances { get; set; }
    }

    [Serializable]
    public class InsertOrUpdateOperation : PersistenceOperation
    {
        public bool InsertOrUpdateRelatedInstances { get; set; }
    }

    [Serializable]
    public class DeleteOperation : PersistenceOperation
    {
    }

    /// <summary>Locks the instance before the next operation (a check-out).</summary>
    [Serializable]
    public class ObtainLockOperation : PersistenceOperation
    {
    }

    /// <summary>Frees or keeps the lock of an instance.</summary>
    [Serializable]
    public class ManageLockOperation : PersistenceOperation
    {
        public ManageLockOperation(bool releaseLock, bool promotePrivateWorkingCopy = false, bool onlyExecuteIfLockHeld = false)
        {
            ReleaseLock = releaseLock;
            PromotePrivateWorkingCopy = promotePrivateWorkingCopy;
            OnlyExecuteIfLockHeld = onlyExecuteIfLockHeld;
        }

        /// <summary>Frees the lock (checks the instance in).</summary>
        public bool ReleaseLock { get; }
        /// <summary>Sends the local copy's changes to the repository.</summary>
        public bool PromotePrivateWorkingCopy { get; }
        /// <summary>Does nothing unless the instance holds a lock.</summary>
        public bool OnlyExecuteIfLockHeld { get; }
    }

    /// <summary>Deletes the local copy of an instance's file.</summary>
    [Serializable]
    public class PurgeLocalBackingFileOperation : PersistenceOperation
    {
    }

    /// <summary>Removes the file behind an instance from the repository.</summary>
    [Serializable]
    public class RemoveBackingFileOperation : PersistenceOperation
    {
    }
}

namespace Bentley.EC.Persistence.FileSystemResource
{
    /// <summary>The local store of files retrieved from a repository: a working directory per connection.</summary>
    public class FileResourceManager
    {
        public FileResourceManager(Bentley.ECSystem.Repository.RepositoryConnection connection)
        {
            string root = Environment.GetEnvironmentVariable("DMS_WORKDIR");
            if (string.IsNullOrEmpty(root))
                root = Path.Combine(Path.GetTempPath(), "ec_working");
            WorkingDirectory = root;
        }

        /// <summary>The folder below which the retrieved files lie.</summary>
        public string WorkingDirectory { get; }

        /// <summary>Records that the instance's local file is the repository's copy as of the time given.</summary>
        public void SetAsSynchronizedWithRepository(IECInstance instance, string pluginId, string relativePath, DateTime lastUpdateTime)
        {
            NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.SetIn(instance.ExtendedDataValueSetter, new FileBackedDescriptor(pluginId, relativePath, lastUpdateTime));
        }

        /// <summary>Deletes the backup copies (name~) of the instance's local file.</summary>
        public void PurgeBackups(IECInstance instance)
        {
            FileBackedDescriptor descriptor;
            if (NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(instance.ExtendedData, out descriptor))
                Purge(Path.Combine(WorkingDirectory, descriptor.RelativePath));
        }

        /// <summary>Drops what the store keeps beside a local file (its backup copy, name~); the file stays.</summary>
        public static void Purge(string fullPath)
        {
            if (File.Exists(fullPath + "~"))
                File.Delete(fullPath + "~");
        }
    }
}
