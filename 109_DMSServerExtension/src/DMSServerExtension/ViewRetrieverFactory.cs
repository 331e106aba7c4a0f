/*
 * Creates view retrievers by reflection and supplies DefaultViewRetriever, the fallback that
 * DmsObjectClassFactory uses when no view factory matches a resolved class.
 */
using System;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem;
using Bentley.ECSystem.Configuration;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using VMNavigation = Bentley.EC.Presentation.Navigation;
using VMView = Bentley.EC.Presentation.View;
using Bentley.EC.Persistence.Operations;
using DmsUtility;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects;

namespace DMSServerExtension
{
  /// <summary>
  /// HandlerClass needs a public constructor that takes one GetViewData, or Create throws at run
  /// time.
  /// </summary>
  public class ViewRetrieverFactory<HandlerClass>
    : IViewRetrieverClassFactory
     where HandlerClass : IViewRetriever
  {
    #region IViewRetrieverClassFactory Members

    public virtual IViewRetriever Create ( GetViewData getViewData )
    {
      return (IViewRetriever) Activator.CreateInstance ( typeof ( HandlerClass ),getViewData );
    }

    #endregion
  }

  /// <summary>
  /// Creates a default view retriever
  /// </summary>
  public class DefaultViewRetriever : IViewRetriever
  {
    #region Constructor
    public DefaultViewRetriever ( GetViewData getViewData )
    {
    }     
    #endregion

    #region IViewRetriever Members

    /// <summary>
    /// Does nothing, so the ECView stays exactly as the caller built it.
    /// </summary>
    public virtual void GetView ( VMView.ECView ecView,  VMNavigation.NavNode navNode ) 
    {
    }
    
    #endregion
  }
}
