/*
 * Creates operation executors of a fixed HandlerClass by reflection, for registration in
 * DmsObjectClassFactory.
 */
using System;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem;
using Bentley.ECSystem.Configuration;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Operations;
using DmsUtility;


namespace DMSServerExtension
{
  /// <summary>
  /// Provides operation executor instances for specific class handler objects
  /// </summary>
  public class OperationExecutorFactory<HandlerClass>
    : IOperationsExecutorClassFactory
     where HandlerClass : IOperationsExecutor
  {
    #region IOperationsExecutorClassFactory Members

    public virtual IOperationsExecutor Create ( ExecutionData executionData )
    {
      // HandlerClass needs a public constructor that takes one ExecutionData; the where clause
      // checks only the interface, so a missing constructor throws MissingMethodException here at
      // run time.
      return (IOperationsExecutor) Activator.CreateInstance ( typeof ( HandlerClass ), executionData );
    }

    #endregion
  }  
}
