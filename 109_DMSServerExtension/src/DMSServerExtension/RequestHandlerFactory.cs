/*
 * Builds query handlers by reflection and lets new code wrap the handler a class already had.
 * RequestHandlerFactory constructs HandlerClass directly. WrappedRequestHandlerFactory.Register
 * puts itself into DmsObjectClassFactory under a class name and keeps the factory it displaced.
 * Each Create then builds that earlier factory's handler first and passes it to the new
 * HandlerClass, typically a WrappedRequestHandler subclass, which can delegate to it. Registering
 * several wrappers for one name stacks them, with the latest outermost.
 */
using System;
using System.IO;
using Bentley.ECObjects.Instance;
using Bentley.ECOM;
using Bentley.ECSystem;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Operations;
using Bentley.ECObjects.Schema;

namespace DMSServerExtension
{
  /// <summary>
  /// Provides queryHandler instances for specific class handler objects
  /// </summary>
  public class RequestHandlerFactory<HandlerClass>
    : IQueryRequestHandlerClassFactory
     where HandlerClass : IQueryRequestHandler
  {
    #region IRequestHandlrClassFactory Members

    public virtual IQueryRequestHandler Create ( QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria )
    {
      // HandlerClass needs a public constructor taking a QueryInformation, an IECClass and a
      // SelectCriteria; a mismatch throws at run time.
      return (IQueryRequestHandler) Activator.CreateInstance ( typeof ( HandlerClass ), requestParams, classInfo, selectCriteria );
    }

    #endregion
  }


  /// <summary>
  /// Provides queryHandler instances for specific class handler objects, with support for wrapped objects
  /// </summary>
  public class WrappedClassFactory<FactoryInterface>
  {
    /// <summary>
    /// Null until it is set; Register sets it to whatever factory was displaced.
    /// </summary>
    protected FactoryInterface m_wrappedFactory;

    public virtual FactoryInterface WrappedFactory 
    {
      get 
      {
        return m_wrappedFactory;
      }
      set
      {
        m_wrappedFactory = value;
      }
    }
  }

  public class WrappedRequestHandlerFactory<HandlerClass>
    : WrappedClassFactory<IQueryRequestHandlerClassFactory>,
    IQueryRequestHandlerClassFactory
     where HandlerClass : IQueryRequestHandler
  {
    #region IRequestHandlerClassFactory Members

    public virtual IQueryRequestHandler Create ( QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria )
    {
      IQueryRequestHandler wrappedHandler;
      // With no wrapped factory, the new handler gets null as its inner handler.
      if ( null != WrappedFactory )
        wrappedHandler = WrappedFactory.Create ( requestParams, classInfo, selectCriteria );
      else
        wrappedHandler = null;

      // HandlerClass must accept the inner handler first and then the three query arguments, as
      // WrappedRequestHandler's constructor does.
      return (IQueryRequestHandler) Activator.CreateInstance ( typeof ( HandlerClass ), wrappedHandler, requestParams, classInfo, selectCriteria );
    }

    #endregion

    /// <summary>
    /// Only an exact entry for className is wrapped: if the class was served through a base class
    /// or the default, RegisterQueryClassFactory returns null and the wrapper gets no inner
    /// handler.
    /// </summary>
    public static void Register ( string className, WrappedRequestHandlerFactory<HandlerClass> factory )
    {
      DmsObjectClassFactory classFactory = DmsObjectClassFactory.GetInstance ();  
      factory.WrappedFactory = classFactory.RegisterQueryClassFactory ( className, factory );
    }
  }


  /// <summary>
  /// Extended querHandler object that is constructed with a default handler to delegate processing to
  /// </summary>
  public abstract class WrappedRequestHandler  : IQueryRequestHandler
  {
    /// <summary>
    /// May be null when no earlier factory existed, so subclasses need to check it before
    /// delegating.
    /// </summary>
    protected virtual IQueryRequestHandler WrappedHandler
    {
      get 
      {
        return m_defaultHandler;
      }
    }

    /// <summary>
    /// Holds a boxed copy of the QueryInformation given at construction; unboxing it to read it
    /// yields another copy, so nothing done to it reaches the caller's struct.
    /// </summary>
    protected virtual ValueType RequestParams
    {
      get
      {
        return m_requestParams;
      }
    }
    
    protected virtual IECClass ClassInfo 
    {
      get 
      {
        return m_classInfo;
      }
    }

    protected virtual SelectCriteria SelectCriteria 
    {
      get 
      {
        return m_selectCriteria;
      }
    }

    private IQueryRequestHandler m_defaultHandler;
    private ValueType m_requestParams;
    private IECClass m_classInfo;
    private SelectCriteria m_selectCriteria;

    public WrappedRequestHandler ( IQueryRequestHandler wrappedHandler, ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria )
    {
      m_defaultHandler = wrappedHandler;
      m_requestParams = requestParams;
      m_classInfo = classInfo;
      m_selectCriteria = selectCriteria;
    }
    /// <summary>
    /// Each subclass carries out the query itself; the wrapped handler is used only if the subclass
    /// calls it.
    /// </summary>
    public abstract Bentley.ECOM.ProjectWiseProvider.ArrayListDataSupplier ExecuteQuery ( Bentley.EC.Persistence.Query.WhereCriteria whereCriteria, ref int pTotalCount );
  }
   
}
