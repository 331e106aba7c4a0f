/*
 * Creates relationship handlers of a fixed HandlerClass by reflection, for registration in
 * DmsObjectClassFactory.
 */
using System;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM;
using Bentley.ECSystem;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence.Query;
using Bentley.Collections;

namespace DMSServerExtension
{
  /// <summary>
  /// Provides joinHandler instances for specific class handler objects
  /// </summary>
  public class RelationshipHandlerFactory<HandlerClass>  
    : IRelationshipRequestHandlerClassFactory
     where HandlerClass : IRelationshipRequestHandler
  {
    #region IJoinHandlerClassFactory Members

    public virtual IRelationshipRequestHandler Create (
      QueryInformation requestParams, 
      IECClass classInfo, 
      RelatedClassSpecifier relatedClass, 
      SelectCriteria selectCriteria, 
      WhereCriteria whereCriteria, 
      IExtendedParameters requestCache )
    {
      // HandlerClass needs a public constructor with these six arguments in this order. The
      // classInfo passed in is the parent class given to CreateRelationshipRequestHandler. A
      // constructor mismatch fails only here, at run time.
      return (IRelationshipRequestHandler) Activator.CreateInstance (
        typeof ( HandlerClass ), 
        requestParams, 
        classInfo, 
        relatedClass,
        selectCriteria,
        whereCriteria,
        requestCache );
    }

    #endregion
  }

}
