/*
 * Wraps operation executors the same way the wrapped query factory does. Register installs the
 * factory in DmsObjectClassFactory under a class name and keeps the factory it displaced. Create
 * builds the displaced factory's executor first and passes it, with the ExecutionData, to
 * HandlerClass. HandlerClass is usually a WrappedExecuteHandler subclass, whose ExecuteOperations
 * runs its own steps and can delegate to WrappedHandler.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem;
using Bentley.ECSystem.Configuration;
using Bentley.ECSystem.Operations;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Operations;
using System.Collections;
using DmsUtility;
using Bentley.ECSystem.Repository;

namespace DMSServerExtension
{
  /// <summary>
  /// Provides operation executor instances for specific class handler objects
  /// </summary>
  public class WrappedOperationExecutorFactory<HandlerClass>  
    : WrappedClassFactory<IOperationsExecutorClassFactory>,
    IOperationsExecutorClassFactory
     where HandlerClass : IOperationsExecutor
  {
    #region IOperationsExecutorClassFactory Members

    public virtual IOperationsExecutor Create ( ExecutionData executionData )
    {
      IOperationsExecutor wrappedHandler;
      // When no earlier factory exists, the new executor receives null as its WrappedHandler.
      if ( null != WrappedFactory )
        wrappedHandler = WrappedFactory.Create ( executionData );
      else
        wrappedHandler = null;

      return (IOperationsExecutor) Activator.CreateInstance ( typeof ( HandlerClass ), wrappedHandler, executionData );
    }

    #endregion

    /// <summary>
    /// Only an exact registration for className is captured; a class served by a base class entry
    /// or by the default executor gets null as its inner executor.
    /// </summary>
    public static void Register ( string className, WrappedOperationExecutorFactory<HandlerClass> factory )
    {
      DmsObjectClassFactory classFactory = DmsObjectClassFactory.GetInstance ();  
      factory.WrappedFactory = classFactory.RegisterExecutorClassFactory ( className, factory );
    }
  }
  /// <summary>
  /// Extended execHandler object that is constructed with a default handler to delegate processing to
  /// </summary>
  public abstract class WrappedExecuteHandler  : IOperationsExecutor
  {
    /// <summary>
    /// Null when nothing was registered under the name beforehand, so subclasses need to check it
    /// before delegating.
    /// </summary>
    protected virtual IOperationsExecutor WrappedHandler
    {
      get 
      {
        return m_defaultHandler;
      }
    }

    protected virtual ExecutionData ExecutionContext 
    {
      get 
      {
        return m_executionData;
      }
    }

    public WrappedExecuteHandler ( IOperationsExecutor wrappedHandler, ExecutionData executionData ) 
    {
      m_executionData = executionData;
      m_defaultHandler = wrappedHandler;
    }
    /// <summary>
    /// Subclasses define the whole operation run; nothing reaches the wrapped executor unless they
    /// call it.
    /// </summary>
    public abstract void ExecuteOperations ( System.Collections.Generic.IList<IECInstance> instances, System.Collections.Generic.IList<ECOperation> operationSequence );

    #region Operation Methods

    private ExecutionData m_executionData;
    private IOperationsExecutor m_defaultHandler;

    #endregion
  }
}
