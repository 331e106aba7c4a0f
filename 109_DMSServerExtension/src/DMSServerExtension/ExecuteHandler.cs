/*
 * Runs a batch of EC operation sequences against ProjectWise-backed instances, one instance at a
 * time. ExecuteOperations first orders the instances: documents by ItemType, other classes by
 * name, and original document versions ahead of new ones when the sequence ends in a delete. It
 * then runs the whole sequence on each instance through ExecuteOperationSequenceOnInstance, which
 * dispatches every operation to a commit, lock, file or version helper, most of which delegate to
 * a shared FileAccessHelper. Instances that an earlier instance returned as modified or referenced
 * are skipped. A failure is reported per instance, and only cancellation aborts the batch.
 */
using System;
using System.Collections.Generic;


using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;

using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;


using Bentley.ECOM.ProjectWiseProvider;


namespace DMSServerExtension
{
	/// <summary>
	/// Bundles the per-batch state that ExecuteHandler reads for every operation; the handler keeps
	/// the object it is given rather than copying the fields.
	/// </summary>
	public class ExecutionData
	{
		public RepositoryConnection				Connection;
		public IECSchema						Schema;
		/// <summary>
		/// Commit comment passed to every DMS commit and to lock management.
		/// </summary>
		public string							Comments;
		/// <summary>
		/// Passed to lock, retrieve, export and purge calls.
		/// </summary>
		public LoadModifiers                    LoadModifiers;
		/// <summary>
		/// Used only when committing DMSDocument instances.
		/// </summary>
		public WriteModifiers                   WriteModifiers;
		public BatchExecutionController<IECInstance> BatchExecutionController;
		public Bentley.Collections.IExtendedParameters ContextData;
	}


  public partial class ExecuteHandler : IOperationsExecutor
  {

    private ExecutionData m_executionData;

    /// <summary>
    /// Built once from the same connection, batch controller and context data, and shared by the
    /// lock and file operations of every instance in the batch.
    /// </summary>
    protected FileAccessHelper m_controller;
    

    #region Constructors
    /// <summary>
    /// Constructor, stores variables
    /// </summary>
    public ExecuteHandler (ExecutionData executionData)
    {
      this.m_executionData = executionData;

      m_controller = new FileAccessHelper (executionData.Connection, executionData.BatchExecutionController, executionData.ContextData);
    }
    #endregion Constructors


    #region IOperationsExecutor Members

    public virtual void ExecuteOperations (IList<IECInstance> instances, IList<ECOperation> operationSequence)
    {
      // Sorts a copy, so the caller's list keeps its order.
      List<IECInstance> listToProcess = new List<IECInstance> (instances);
      // Two DMSDocuments compare by ItemType ascending; any other pair compares by class name
      // ordinally, so "DMSDocument" sorts before "DMSFolder" because 'D' < 'F' at index 3.
      // List.Sort is not stable, so equal keys may come out in any order.
      listToProcess.Sort(delegate (IECInstance left, IECInstance right) 
      {
		    IECClass lClass = left.ClassDefinition;
		    IECClass rClass = right.ClassDefinition;
        string lecType = (lClass as IECClass).Name;
        string recType = (rClass as IECClass).Name;
        if (lecType.Equals("DMSDocument") && recType.Equals("DMSDocument"))
        {
          // Throws if a DMSDocument has no ItemType value convertible to Int32.
          int ltypeValue = Convert.ToInt32(left["ItemType"].NativeValue);
          int rtypeValue = Convert.ToInt32(right["ItemType"].NativeValue);
          if (ltypeValue < rtypeValue)
          {
            return -1;
          }
          else if (ltypeValue == rtypeValue)
          {
            return 0;
          }
          else
          {
            return 1;
          }
        }
        return string.CompareOrdinal(lecType, recType);
      });

      bool doDeletesLast;
      // Deletes count as last only when the final operation of the sequence is a DeleteOperation;
      // an empty sequence never reorders.
      if (operationSequence.Count > 0 && typeof (DeleteOperation).IsInstanceOfType (operationSequence[operationSequence.Count - 1]))
      {
        doDeletesLast = true;
      }
      else
      {
        doDeletesLast = false;
      }

      if (doDeletesLast)
      {
        // Splits the input into DMSDocuments with OriginalNo > 0 and everything else, keeping the
        // input order rather than the sorted order.
        List<IECInstance> originalVersions = new List<IECInstance>();
        List<IECInstance> newVersions = new List<IECInstance>();

        foreach (IECInstance instance in instances)
        {
          int originalNo = 0;
          if (instance.ClassDefinition.Name.Equals("DMSDocument"))
          {
            IECPropertyValue propVal = instance["OriginalNo"];
            if (null != propVal && !propVal.IsNull)
            {
              originalNo = Convert.ToInt32(instance["OriginalNo"].NativeValue);
              if (originalNo > 0)
              {
                originalVersions.Add(instance);
                continue;
              }
            }
          }
          newVersions.Add(instance);
        }

        // The reordered list replaces the sorted one only when both groups are non-empty;
        // otherwise the sorted order stands.
        if (originalVersions.Count > 0 && newVersions.Count > 0)
        {
          originalVersions.AddRange(newVersions);
          listToProcess = originalVersions;
        }
      }

      // Collects every instance returned as modified or referenced, so later entries that the
      // FindInstance predicate matches here are not processed a second time.
      List<IECInstance> addedInstances = new List<IECInstance>();

      foreach (IECInstance instance in listToProcess)
      {
        FindInstance finder = new FindInstance(instance);
        if (null == addedInstances.Find(finder.Predicate))
        {
          // Checked once per processed instance, before its sequence runs.
          m_executionData.BatchExecutionController.ThrowIfCanceled(); // allow cancellation

          IEnumerable<IECInstance> references = null;

          IEnumerable<IECInstance> modified = ExecuteOperationSequenceOnInstance(instance, operationSequence, instances, ref references);

          // A null result means the sequence failed and its error was already raised, so nothing
          // is added and no success result is sent.
          if (null != modified)
          {
            addedInstances.AddRange(modified);
            if (null != references)
            {
              addedInstances.AddRange(references);
            }
            // Check to see if on success result should be triggered.
            if (m_executionData.BatchExecutionController.RaiseOnSuccessResult)
            {
              foreach (IECInstance modInst in modified)
              {
                m_executionData.BatchExecutionController.RaiseExecutionResultAvailable (
                    new ExecutionResult<IECInstance> (operationSequence, modInst, m_executionData.Connection.RepositoryIdentifier.ECPluginID));
              }
            }
          }
        }
      }
    }

    #endregion

    /// <summary>
    /// Gives subclasses read access to the batch state passed to the constructor.
    /// </summary>
    protected virtual ExecutionData ExecutionParameters
    {
      get
      {
        return m_executionData;
      }
    }

    /// <summary>
    /// Applies every operation in order to one instance and returns the instances touched, usually
    /// the instance once per handled operation. references is passed on to lock and file helpers,
    /// which may fill it with related instances. On the first error it raises a failure result for
    /// this instance and returns null, so later operations in the sequence are not run.
    /// </summary>
    protected virtual IEnumerable<IECInstance> ExecuteOperationSequenceOnInstance (IECInstance instance, IList<ECOperation> operationSequence, IList<IECInstance> currentSet, ref IEnumerable<IECInstance> references)
    {
      List<IECInstance> modified = new List<IECInstance> ();

      ExecutionError executionError = null;
      // Set by an ObtainLockOperation and read by later retrieve and export operations, so the
      // lock request must come before them in the sequence.
      bool needsLock = false;
      for (int i = 0; i < operationSequence.Count; i++)
      {
        IEnumerable<IECInstance> circumstantial = null;
        try
        {
          ECOperation operation = operationSequence [i];

          if (typeof (ObtainLockOperation).IsInstanceOfType (operation))
          {
            needsLock = true;
            continue;
          }

          if (typeof (ManageLockOperation).IsInstanceOfType (operation))
          {
            ManageLock (operation as ManageLockOperation, instance, ref references);
            // Added in the finally block even though continue follows, so the instance is counted
            // for each handled operation.
            circumstantial = new IECInstance [] {instance};
            continue;
          }

          if (typeof (InsertOperation).IsInstanceOfType (operation) || typeof (UpdateOperation).IsInstanceOfType (operation) || typeof (InsertOrUpdateOperation).IsInstanceOfType (operation))
          {
            bool insertOrUpdateRelatedInstances = false;
            if (typeof (InsertOperation).IsInstanceOfType (operation))
            {
              insertOrUpdateRelatedInstances = (operation as InsertOperation).InsertOrUpdateRelatedInstances;
            }
            else if (typeof (UpdateOperation).IsInstanceOfType (operation))
            {
              insertOrUpdateRelatedInstances = (operation as UpdateOperation).InsertOrUpdateRelatedInstances;
            }
            else if (typeof (InsertOrUpdateOperation).IsInstanceOfType (operation))
            {
              insertOrUpdateRelatedInstances = (operation as InsertOrUpdateOperation).InsertOrUpdateRelatedInstances;
            }

            // A null list tells CommitInstance not to recurse into related instances.
            IList<ECTypedKey> traversedKeys = null;

            if (insertOrUpdateRelatedInstances)
            {
              traversedKeys = new List<ECTypedKey> ();
            }

            CommitInstance (operation, instance, traversedKeys);
            circumstantial = new IECInstance [] {instance};
            continue;
          }
          else if (typeof (DeleteOperation).IsInstanceOfType (operation) && DeleteObject (instance))
          {
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(RetrieveBackingFileOperation).IsInstanceOfType(operation))
          {
            // Folders get their retrieve prepared with the whole current set first; other classes
            // go straight to RetrieveFile.
            if (instance.ClassDefinition.Name.Equals("DMSFolder"))
            {
              m_controller.PrepareRetrieveOperation(instance, "RetrieveBackingFileOperation", needsLock, m_executionData.LoadModifiers, currentSet);
            }
            // A new ExecutionStatusController carries the operation index i, so errors reported
            // later during the transfer refer to this step.
            RetrieveFile(operation as RetrieveBackingFileOperation, needsLock, instance, new ExecutionStatusController(m_executionData.Connection.RepositoryIdentifier.ECPluginID, m_executionData.BatchExecutionController, operationSequence, i, instance), ref references);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(ExportBackingFileOperation).IsInstanceOfType(operation))
          {
            m_controller.PrepareRetrieveOperation(instance, "ExportBackingFileOperation", needsLock, m_executionData.LoadModifiers, currentSet);
            ExportFile(operation as ExportBackingFileOperation, needsLock, instance, new ExecutionStatusController(m_executionData.Connection.RepositoryIdentifier.ECPluginID, m_executionData.BatchExecutionController, operationSequence, i, instance), ref references);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(PurgeLocalBackingFileOperation).IsInstanceOfType(operation))
          {
            PurgeFile(operation as PurgeLocalBackingFileOperation, instance, ref references);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(RemoveBackingFileOperation).IsInstanceOfType(operation))
          {
            RemoveFile(operation as RemoveBackingFileOperation, instance);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(NewVersionOperation).IsInstanceOfType(operation))
          {
            CreateVersion(operation as NewVersionOperation, instance);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(GenerateCodeOperation).IsInstanceOfType(operation))
          {
            GenerateDocumentCode(operation as GenerateCodeOperation, instance);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(ClearDocumentCode).IsInstanceOfType(operation))
          {
            RemoveDocumentCode(operation as ClearDocumentCode, instance);
            circumstantial = new IECInstance[] { instance };
            continue;
          }
          else if (typeof(ChangePasswordOperation).IsInstanceOfType(operation))
          {
            // Does not touch the instance, so nothing is added to the modified list.
            ChangePassword(operation as ChangePasswordOperation);
            continue;
          }
          else
          {
            // A subclass that handles the operation returns true; the instance is then not added
            // to the modified list for it.
            if (ExecuteCustomOperation (operation, instance))
            {
              continue;
            }

            // Unsupported operations flagged IgnoreIfNotSupported are skipped silently; others
            // become an OperationNotSupportedException for this step.
            if (null == executionError && !operation.IgnoreIfNotSupported)
            {
              executionError = new ExecutionError (
                  i, 
                  new OperationNotSupportedException (
                      "The ProjectWise Plugin does not support the operation " + operation.GetType ().Name,
                      operationSequence,
                      i
                  )
              );
            }
          }
        }
        catch (BatchExecutionTerminatedException)
        {
          // Rethrown so that termination of the batch ends the whole run instead of being recorded
          // as one instance's failure.
          throw;
        }
        catch (Exception e)
        {
          // Any other exception becomes this instance's error at step i.
          executionError = new ExecutionError (i, e);
        }
        finally
        {
          if (null != circumstantial)
          {
            modified.AddRange (circumstantial);
          }
        }
        if (null != executionError)
        {
          m_executionData.BatchExecutionController.RaiseExecutionResultAvailable(new ExecutionResult<IECInstance>(operationSequence, instance, executionError, m_executionData.Connection.RepositoryIdentifier.ECPluginID));
          return null;
        }
      }

      return modified;
    }


    /// <summary>
    /// Wraps the instance in the DMS class matching its class name and commits it, throwing if the
    /// returned error code signals failure. When traversedKeys is given, instances related through
    /// relationship instances are committed too: targets before this instance and sources after it.
    /// Keys already in the list are skipped, which stops cycles. Any other class gets no wrapper,
    /// so only its related instances are committed, and only when traversal is on.
    /// </summary>
    protected virtual void CommitInstance(ECOperation operation, IECInstance instance, IList<ECTypedKey> traversedKeys)
    {
      DMSInstance dmsInstance = null;

      if (instance.ClassDefinition.Name.Equals("DMSDocument"))
      {
        dmsInstance = new DMSDocument(m_executionData.Connection, instance, m_executionData.WriteModifiers);
      }
      else if (instance.ClassDefinition.Name.Equals("DMSFolder"))
      {
        dmsInstance = new DMSFolder(m_executionData.Connection, instance);
      }
      else if (instance.ClassDefinition.Name.Equals("DMSAuditTrailRecord"))
      {
        dmsInstance = new DMSAuditTrailRecord(m_executionData.Connection, instance);
      }
      else if (instance.ClassDefinition.Name.Equals("DMSUser"))
      {
        dmsInstance = new DMSUser(m_executionData.Connection, instance);
      }
      else if (instance.ClassDefinition.Is(m_executionData.Schema["DMSEnvironment"]))
      {
        dmsInstance = new DMSAttributeSheet(m_executionData.Connection, instance);
      }

      List<IECInstance> sources = new List<IECInstance>();
      List<IECInstance> targets = new List<IECInstance>();

      foreach (IECRelationshipInstance tmpRelInstance in instance.GetRelationshipInstances())
      {
        // Reference comparison: the instance is the source when it is the same object as the
        // relationship's Source.
        if (tmpRelInstance.Source == instance)
        {
          targets.Add(tmpRelInstance.Target);
        }
        else
        {
          sources.Add(tmpRelInstance.Source);
        }
      }

      if (null != traversedKeys)
      {
        // Added before recursing so that a target pointing back to this instance does not commit
        // it again.
        traversedKeys.Add(new ECTypedKey(instance));
        foreach (IECInstance target in targets)
        {
          ECTypedKey key = new ECTypedKey(target);
          if (!traversedKeys.Contains(key))
          {
            CommitInstance(operation, target, traversedKeys);
          }
        }
      }

      if (null != dmsInstance)
      {
        int error = dmsInstance.Commit(m_executionData.Comments, m_executionData.ContextData);

        DmsUtility.Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_executionData.Connection, true), error, true);
      }

      if (null != traversedKeys)
      {
        foreach (IECInstance source in sources)
        {
          ECTypedKey sourceKey = new ECTypedKey (source);
          if (!traversedKeys.Contains (sourceKey))
          {
            CommitInstance (operation, source, traversedKeys);
          }
        }
      }

      // After a commit, the cached documents or projects for the connection are marked outdated so
      // later reads do not use data from before the commit.
      if (instance.ClassDefinition.Name.Equals("DMSDocument"))
      {
        DmsCache.Get(m_executionData.Connection).OutdateDocumentCache();
      }
      else if (instance.ClassDefinition.Name.Equals("DMSFolder"))
      {
        DmsCache.Get(m_executionData.Connection).OutdateProjectCache();
      }
    }


    protected virtual void ManageLock(ManageLockOperation operation, IECInstance instance, ref IEnumerable<IECInstance> references)
    {
      m_controller.ManageLock(instance, operation, m_executionData.Comments, m_executionData.LoadModifiers, m_executionData.ContextData, ref references);
    }


    protected virtual void RetrieveFile(RetrieveBackingFileOperation operation, bool needsLock, IECInstance instance, IExecutionStatusController delayedExceptionHandler, ref IEnumerable<IECInstance> references)
    {
      m_controller.RetrieveFile (instance, operation, needsLock, m_executionData.LoadModifiers, delayedExceptionHandler, ref references);
    }
    

    /// <summary>
    /// Export uses the same helper RetrieveFile path as retrieval, passing the export operation
    /// instead.
    /// </summary>
    protected virtual void ExportFile(ExportBackingFileOperation operation, bool needsLock, IECInstance instance, IExecutionStatusController delayedExceptionHandler, ref IEnumerable<IECInstance> references)
    {
      m_controller.RetrieveFile (instance, operation, needsLock, m_executionData.LoadModifiers, delayedExceptionHandler, ref references);
    }

    protected virtual void PurgeFile(PurgeLocalBackingFileOperation operation, IECInstance instance, ref IEnumerable<IECInstance> references)
    {
      m_controller.PurgeFile (instance, operation, m_executionData.LoadModifiers, ref references);
    }


    protected virtual void RemoveFile(RemoveBackingFileOperation operation, IECInstance instance)
    {
      m_controller.RemoveFile (instance, operation);
    }
    

    /// <summary>
    /// Always returns false here, so any operation not listed above is reported as unsupported
    /// unless a subclass overrides this.
    /// </summary>
    protected virtual bool ExecuteCustomOperation (ECOperation operation, IECInstance instance)
    {
      return false;
    }

  }


  // used for uniquing the lists of IOperationsExecutor by type
  public class ExecutorTypeEqualityComparer : IEqualityComparer<IOperationsExecutor>
  {
    /// <summary>
    /// Two executors are equal when their runtime types match, whatever their state.
    /// </summary>
    public virtual bool Equals (IOperationsExecutor x, IOperationsExecutor y)
    {
      return EqualityComparer<Type>.Default.Equals (x.GetType (), y.GetType ());
    }
    public virtual int GetHashCode (IOperationsExecutor obj)
    {
      return EqualityComparer<Type>.Default.GetHashCode (obj.GetType ());
    }
  }

  /// <summary>
  /// Holds the connection, required field names and context data for a view request.
  /// </summary>
  public class GetViewData
  {
    public RepositoryConnection Connection;
    public string[] RequiredFields;
    public Bentley.Collections.IExtendedParameters ContextData;

    public GetViewData(RepositoryConnection connection, string[] requiredFields, Bentley.Collections.IExtendedParameters contextData)
		{
      Connection = connection;
      RequiredFields = requiredFields;
      ContextData = contextData;
		}
  }
}
