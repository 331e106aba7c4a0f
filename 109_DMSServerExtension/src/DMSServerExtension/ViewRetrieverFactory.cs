using System;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Xml;
using Bentley.ECSystem;
using Bentley.ECSystem.Configuration;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.SQL;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Exceptions;
using VMNavigation = Bentley.EC.Presentation.Navigation;
using VMItemKey = Bentley.EC.Presentation.ItemKey;
using VMProperty = Bentley.EC.Presentation.Property;
using VMPropertyGroup = Bentley.EC.Presentation.PropertyGroup;
using VMView = Bentley.EC.Presentation.View;
using VMInstance = Bentley.EC.Presentation.Instance;
using VMRepository = Bentley.EC.Presentation.Repository;
using Bentley.EC.Persistence.Operations;
using DmsUtility;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects;
using Bentley.ECObjects.InfoModel.PropertySpecifier;

namespace DMSServerExtension
{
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

    public virtual void GetView ( VMView.ECView ecView,  VMNavigation.NavNode navNode ) 
    {
    }
    
    #endregion
  }
}
