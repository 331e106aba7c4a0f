using System.Dynamic;
using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;


namespace DMSServerExtension
    {
    #region Public Interface

    /// <summary>Interface for getting a <see cref="RelationshipRequestHandler"/>.</summary>
    public interface IRelationshipRequestHandlerClassFactory
        {
        /// <summary>Creates a <see cref="RelationshipRequestHandler"/>.</summary>
        /// <param name="requestParams">Parameters of the ECSQL request.</param>
        /// <param name="parentClassInfo">Class of the parent ECInstance.</param>
        /// <param name="relatedClass">Specifies the relationship between the parent and child class.</param>
        /// <param name="selectCriteria">Selection criteria.</param>
        /// <param name="whereCriteria">Where criteria.</param>
        /// <returns>A <see cref="RelationshipRequestHandler"/>.</returns>
        IRelationshipRequestHandler Create (QueryInformation requestParams, IECClass parentClassInfo, RelatedClassSpecifier relatedClass, SelectCriteria selectCriteria, WhereCriteria whereCriteria, IExtendedParameters requestCache);
        }
       
    #endregion Public Interface
       
    }


namespace DMSServerExtension
    {
    #region Public Interface

    public interface IViewRetriever
        {
        void GetView (ECView ecView, NavNode navNode);
        }
       
       
    /// <summary>Interface for getting an <see cref="IViewRetriever"/>.</summary>
    public interface IViewRetrieverClassFactory
        {
        /// <summary>Creates an <see cref="IViewRetriever"/>.</summary>
        /// <param name="getViewData">Configuration data.</param>
        /// <returns>An <see cref="IViewRetriever"/>.</returns>
        IViewRetriever Create (GetViewData getViewData);
        }
    #endregion Public Interface

    internal partial class MonikerJoinEntry : MonikerEntry
        {
        public IECInstance Instance;
        }
    }



namespace DmsUtility
{
using System.IO.Compression;

internal class CachedProjectBuffer
    {
    private class Implementer : CachedMap<int, DMSServerExtension.IDmsBuffer> 
       { 
       public Implementer (ref CacheDynParams CDP) : base (ref CDP) {} 
       }
    }
}


namespace DmsUtility
{
using System.Security.Cryptography;

internal class CachedTriggers
    {
    private class Implementer : CachedMap<IntIdInDsrcKey, EnvironmentTriggeredColumns> 
       { 
       public Implementer (ref CacheDynParams CDP) : base (ref CDP) {} 

       }
    }
}




namespace DmsUtility
{
using System.IO.Compression;


    /// <summary>
    /// Map of EnvironmentId --> does the TDP have code rules
    /// </summary>
    internal class CachedEnvironmentsWithCodeRules
        {
        private class Implementer : CachedMap<IntIdInDsrcKey, bool> 
           { 
           public Implementer (ref CacheDynParams CDP) : base (ref CDP) {} 
           }
        }

}
