/*
 * Keeps four name-keyed registries, as one process-wide instance, that decide which factory builds
 * query, relationship, operation and view handlers for an EC class. The constructor seeds the
 * built-in entries. GetInstance creates the instance once and announces it through an
 * extensibility event so other code can add its own factories. A lookup matches the class name,
 * then climbs the base class chain while each class has exactly one base, and otherwise falls back
 * to a default factory. Registering a name replaces any earlier entry and returns it, which is how
 * the wrapped factories chain onto what they replace.
 */
using System.Collections.Generic;
using System.IO;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem;
using Bentley.ECSystem.Configuration;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Operations;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using VMNavigation = Bentley.EC.Presentation.Navigation;
using VMView = Bentley.EC.Presentation.View;
using Bentley.EC.Persistence.Operations;
using DmsUtility;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects;
using Bentley.Collections;


namespace DMSServerExtension
{
  #region Class Factories

  /// <summary>
  /// Manages handlers for all classes that derive from DMSObject (or inherited DMSObject classes).
  /// </summary>
  /// <remarks>\sa <cref cref=RequestHandlerFactory> for more information about handlers.</remarks>
  public class DmsObjectClassFactory
  {
    /// <summary>
    /// Created lazily by GetInstance; s_synchroot guards that creation and each registration call.
    /// </summary>
    static DmsObjectClassFactory s_singleton = null;
    static object s_synchroot = new object();

    #region Construction

    /// <summary>
    /// Each registry maps a bare EC class name, without its schema, to the factory for that class;
    /// a class with no entry on itself or its inherited chain gets the matching default below.
    /// </summary>
    private Dictionary<string, IQueryRequestHandlerClassFactory> m_queryHandlers;
    private Dictionary<string, IRelationshipRequestHandlerClassFactory> m_joinHandlers;
    private Dictionary<string, IOperationsExecutorClassFactory> m_executeHandlers;
    private Dictionary<string, IViewRetrieverClassFactory> m_viewHandlers;
    /// <summary>
    /// Used as the default for both query and relationship lookups, so this one object serves as
    /// both kinds of factory.
    /// </summary>
    private DefaultRequestHandlerFactory m_defaultHandler;
    private OperationExecutorFactory<ExecuteHandler> m_defaultExecutor;
    private ViewRetrieverFactory<DefaultViewRetriever> m_defaultViewRetriever;
    

    /// <summary>
    /// Private so that the only instance comes from GetInstance.
    /// </summary>
    private DmsObjectClassFactory ()
    {
      m_queryHandlers = new Dictionary<string, IQueryRequestHandlerClassFactory>();
      m_joinHandlers = new Dictionary<string, IRelationshipRequestHandlerClassFactory>();
      m_executeHandlers = new Dictionary<string, IOperationsExecutorClassFactory>();
      m_viewHandlers = new Dictionary<string, IViewRetrieverClassFactory>();
      m_defaultHandler = new DefaultRequestHandlerFactory ();
      m_defaultExecutor = new OperationExecutorFactory<ExecuteHandler>();
      m_defaultViewRetriever = new ViewRetrieverFactory<DefaultViewRetriever>();
      

      // Dictionary.Add throws on a repeated key, so each seeded name must be distinct within its
      // map; later overrides go through the Register methods instead.
      m_queryHandlers.Add ( "DMSDocument", new RequestHandlerFactory<DocumentRequestHandler> () );
      m_queryHandlers.Add ( "DMSFolder", new RequestHandlerFactory<FolderRequestHandler> () );
      m_queryHandlers.Add ( "DMSSetMember", new RequestHandlerFactory<SetMemberRequestHandler> () );
      m_queryHandlers.Add ( "DMSMoniker", new RequestHandlerFactory<MonikerRequestHandler> () );
      m_queryHandlers.Add ( "DMSAuditTrailRecord", new RequestHandlerFactory<AuditTrailRequestHandler> () );
      m_queryHandlers.Add ( "ODSClass", new RequestHandlerFactory<OdsRequestHandler> () );
      m_queryHandlers.Add ( "OdsSavedQuery", new RequestHandlerFactory<OdsSearchRequestHandler> () );

      // This goes through the locked registration method; the constructor runs inside
      // GetInstance's lock on the same thread, and the C# lock is reentrant, so it does not block.
      RegisterRelationshipClassFactory ( "DocumentIndexedComponents", new RelationshipHandlerFactory<IndexedComponentsHandler> () );

      // ODSClass is also in the query map; the maps are independent, so queries and operations on
      // it get different handlers.
      m_executeHandlers.Add ( "ODSClass", new OperationExecutorFactory <OdsExecuteHandler>() );
      m_executeHandlers.Add ( "ODSInstanceProject", new OperationExecutorFactory<OdsInstanceProjectExecuteHandler> () );
      m_executeHandlers.Add ( "DMSViewColumn", new OperationExecutorFactory <ViewExecuteHandler>() );
      m_executeHandlers.Add ( "DMSUserSettings", new OperationExecutorFactory <UserSettingsHandler>() );
    }

    #endregion

    /// <summary>
    /// Walks from classInfo up the inheritance chain and returns the first factory registered under
    /// a class name. Example: a class whose only base is DMSDocument and which has no entry of its
    /// own misses on the first pass, currClass becomes DMSDocument, and the document query factory
    /// is returned. A null classInfo, or a chain with no match, returns defaultHandler.
    /// </summary>
    private T GetRegisteredClassFactory<T> ( Dictionary<string,T> handlers, IECClass classInfo, T defaultHandler  )
    {
      IECClass currClass = classInfo;

      if ( null != classInfo )
      {
        do 
        {
          if ( handlers.ContainsKey ( currClass.Name ))
            return handlers[currClass.Name];
          // Only single inheritance is followed; a class with zero or two or more bases ends the
          // walk here.
          currClass = ( currClass.BaseClasses!=null && ( currClass.BaseClasses.Length==1 ) ) ? currClass.BaseClasses[0] : null;
        }
        while ( null != currClass );
      }
      
      return defaultHandler;
    }

    /// <summary>
    /// Creates the instance on the first call under s_synchroot and returns that same instance on
    /// every later call.
    /// </summary>
    public static DmsObjectClassFactory GetInstance ()
    {
      lock ( s_synchroot )
      {
        if ( null == s_singleton )
        {
          s_singleton = new DmsObjectClassFactory ();
          // The event fires twice, with 0 and then 1 as its second argument, after s_singleton is
          // set but while the lock is still held; a listener that calls GetInstance or a Register
          // method on the same thread re-enters the lock and gets this instance instead of a new
          // one.
          Bentley.ECSystem.Extensibility.EventHookManager.TriggerEvent ( "Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent", 0, s_singleton, false );
          Bentley.ECSystem.Extensibility.EventHookManager.TriggerEvent ( "Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent", 1, s_singleton, false );
        }        
        return s_singleton;
      }
    }

    /// <summary>
    /// Replaces the query factory for an exact class name and returns the one it displaced, or null
    /// if the name was new. A null handler is stored as given, and lookups that reach it make the
    /// Create methods return null.
    /// </summary>
    public IQueryRequestHandlerClassFactory RegisterQueryClassFactory ( string className, IQueryRequestHandlerClassFactory handler )
    {      
      IQueryRequestHandlerClassFactory previousHandler = null;

      lock ( s_synchroot )
      {
        if ( m_queryHandlers.ContainsKey ( className ) )
        {
          previousHandler = m_queryHandlers[className];
          m_queryHandlers.Remove ( className );
        }
        m_queryHandlers.Add ( className, handler );

        return previousHandler;
      }      
    }

    /// <summary>
    /// Runs the same inheritance lookup that CreateQueryRequestHandler uses, so callers can get the
    /// factory without building a handler.
    /// </summary>
    public IQueryRequestHandlerClassFactory GetRegisteredQueryClassFactory ( IECClass classInfo )
    {
      return GetRegisteredClassFactory<IQueryRequestHandlerClassFactory> ( m_queryHandlers, classInfo, m_defaultHandler );
    }

    /// <summary>
    /// Same replace-and-return rule as RegisterQueryClassFactory, applied to the relationship map.
    /// </summary>
    public IRelationshipRequestHandlerClassFactory RegisterRelationshipClassFactory ( string className, IRelationshipRequestHandlerClassFactory handler )
    {
      IRelationshipRequestHandlerClassFactory previousHandler = null;

      lock ( s_synchroot )
      {

        if ( m_joinHandlers.ContainsKey ( className ) )
        {
          previousHandler = m_joinHandlers[className];
          m_joinHandlers.Remove ( className );
        }
        m_joinHandlers.Add ( className, handler );

        return previousHandler;
      }      
    }

    public IRelationshipRequestHandlerClassFactory GetRegisteredRelationshipClassFactory ( IECClass classInfo )
    {
      // The class passed here should be the relationship class, as
      // CreateRelationshipRequestHandler does.
      return GetRegisteredClassFactory<IRelationshipRequestHandlerClassFactory> ( m_joinHandlers, classInfo, m_defaultHandler );
    }

    /// <summary>
    /// Same replace-and-return rule for operation executors;
    /// WrappedOperationExecutorFactory.Register keeps the returned factory so it can delegate to
    /// it.
    /// </summary>
    public IOperationsExecutorClassFactory RegisterExecutorClassFactory ( string className, IOperationsExecutorClassFactory handler )
    {
      IOperationsExecutorClassFactory previousHandler = null;

      lock ( s_synchroot )
      {

        if ( m_executeHandlers.ContainsKey ( className ) )
        {
          previousHandler = m_executeHandlers[className];
          m_executeHandlers.Remove ( className );
        }
        m_executeHandlers.Add ( className, handler );

        return previousHandler;
      }
    }

    public IOperationsExecutorClassFactory GetRegisteredExecutorClassFactory ( IECClass classInfo )
    {
      return GetRegisteredClassFactory<IOperationsExecutorClassFactory> ( m_executeHandlers, classInfo, m_defaultExecutor );
    }

    /// <summary>
    /// Same replace-and-return rule for view retrievers.
    /// </summary>
    public IViewRetrieverClassFactory RegisterViewRetrieverClassFactory ( string className, IViewRetrieverClassFactory handler )
    {
      IViewRetrieverClassFactory previousHandler = null;

      lock ( s_synchroot )
      {

        if ( m_viewHandlers.ContainsKey ( className ) )
        {
          previousHandler = m_viewHandlers[className];
          m_viewHandlers.Remove ( className );
        }
        m_viewHandlers.Add ( className, handler );

        return previousHandler;
      }
    }

    /// <summary>
    /// Exact name match only: there is no base class walk, and the result is null instead of the
    /// default when the name is absent.
    /// </summary>
    public IViewRetrieverClassFactory GetRegisteredViewRetrieverClassFactory(string className)
    {
        return m_viewHandlers.ContainsKey(className) ? m_viewHandlers[className] : null;
    }

    public IViewRetrieverClassFactory GetRegisteredViewRetrieverClassFactory ( IECClass classInfo )
    {
      return GetRegisteredClassFactory<IViewRetrieverClassFactory> ( m_viewHandlers, classInfo, m_defaultViewRetriever );
    }

    public IQueryRequestHandler CreateQueryRequestHandler (
      RepositoryConnection connection,
      IECSchema schema,
      ECQuery query,
      IECClass forClass,
      IExtendedParameters context,
      Bentley.EC.Persistence.LoadModifiers modifiers )
    {
      // ExpandSelectAllCriteria is called on the query itself before its SelectClause is handed to
      // the handler, so the caller's query object comes back changed.
      if ( null != query.SelectClause && query.SelectClause.SelectAllProperties )
      {
        Bentley.EC.Persistence.Query.QueryHelper.ExpandSelectAllCriteria( query, true, true );
      }

      QueryInformation requestParams = new QueryInformation (
        connection,
        schema,
        query.ExtendedData,        
        context,
        query.MaxResults,
        query.ExtendedDataValueSetter,
        modifiers
        );

      IQueryRequestHandlerClassFactory factory = GetRegisteredClassFactory<IQueryRequestHandlerClassFactory> ( m_queryHandlers, forClass, m_defaultHandler );

      // Null here only when a null factory was registered for the matched name, because the
      // default is never null.
      if ( null == factory )
        return null;

      return factory.Create (
        requestParams,
        forClass,
        query.SelectClause
        );
    }

    /// <summary>
    /// Overload for callers that already hold a QueryInformation; it is taken by ref but passed to
    /// Create by value, so the handler works on a copy.
    /// </summary>
    public IQueryRequestHandler CreateQueryRequestHandler (
      ref QueryInformation requestParams,
      IECClass classInfo,
      SelectCriteria selectCriteria
      )
    {
      IQueryRequestHandlerClassFactory factory = GetRegisteredClassFactory<IQueryRequestHandlerClassFactory> ( m_queryHandlers, classInfo, m_defaultHandler );

      if ( null == factory )
        return null;

      return factory.Create (
        requestParams,
        classInfo,
        selectCriteria
        );
    }

    /// <summary>
    /// The factory is chosen by the relationship class of relatedClass, not by parentClassInfo; if
    /// RelationshipClass is not an IECClass, the cast gives null and the default factory is used.
    /// parentClassInfo reaches Create as its classInfo argument.
    /// </summary>
    public IRelationshipRequestHandler CreateRelationshipRequestHandler (
      ref QueryInformation requestParams,
      RelatedClassSpecifier relatedClass,
      IECClass parentClassInfo,
      SelectCriteria selectCriteria,
      WhereCriteria whereCriteria,
      IExtendedParameters requestCache )
    {
      IRelationshipRequestHandlerClassFactory factory;
      IECClass classInfo = relatedClass.RelationshipClass as IECClass;
      factory = GetRegisteredClassFactory<IRelationshipRequestHandlerClassFactory> ( m_joinHandlers, classInfo, m_defaultHandler );

      if ( null == factory )
        return null;


      return factory.Create (
        requestParams,
        
        parentClassInfo,
        relatedClass,
        selectCriteria,
        whereCriteria,
        requestCache
        );

    }

    /// <summary>
    /// Picks the executor factory for classInfo through the same inheritance walk and defaults to
    /// the generic ExecuteHandler factory.
    /// </summary>
    public IOperationsExecutor CreateOperationsExecutor ( IECClass classInfo, ExecutionData executionData )
    {
      IOperationsExecutorClassFactory factory = GetRegisteredClassFactory<IOperationsExecutorClassFactory> ( m_executeHandlers, classInfo, m_defaultExecutor );

      if ( null == factory )
        return null;

      return factory.Create ( executionData );
    }

    public IViewRetriever CreateViewRetriever ( VMNavigation.NavNode navNode, GetViewData getViewData )
    {
      // first try name without schema
      string className = navNode.Key.ClassName;
      // The first pass matches the bare class name exactly, with no inheritance walk, and wins
      // whenever it finds an entry.
      IViewRetrieverClassFactory factory = m_viewHandlers.ContainsKey(className)?m_viewHandlers[className]:null;
      
      if (null != factory)
        return factory.Create ( getViewData );

      // second try again with a qualified name
      IExtendedParameters session               = PersistenceServiceFactory.GetService ().GetSchemaContext ( getViewData.Connection );
      IECSchema           schemaInfo            = null;
      IECClass            classInfo             = null;

      // Schema version 1.0 is requested with LatestCompatible matching; without a schema name the
      // second pass cannot run, and the result is null instead of the default retriever.
      if ( null != navNode.Key.SchemaName )
        schemaInfo = ECObjects.LocateSchema ( navNode.Key.SchemaName, 1, 0, SchemaMatchType.LatestCompatible, null, session );


      // A schema or class that cannot be found returns null; only a resolved class reaches the
      // base class walk and its default.
      if ( null == schemaInfo )
        return null;

      classInfo = schemaInfo.GetClass ( navNode.Key.ClassName );

      if ( null == classInfo )
        return null;

      // The class's own name already missed above, so this can only match through a base class or
      // fall back to DefaultViewRetriever.
      factory = GetRegisteredClassFactory<IViewRetrieverClassFactory> ( m_viewHandlers, classInfo, m_defaultViewRetriever );

      if ( null == factory )
        return null;

      return factory.Create ( getViewData );
    }

  }


  #endregion
}
