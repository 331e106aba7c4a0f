using BTSTypes;
using System.Collections.Generic;
using System.Threading.Tasks;
using WSGSharp;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public interface IMultipleRequestContext : ILogContext, ILogEntry
    {
        void Add(ICrudRequestMessage request);

        bool Any();

        IEnumerable<object> Execute(Repository repository);
        Task<IEnumerable<object>> ExecuteAsync(Repository repository);

        /// <summary>
        /// When this container exceeds approximateChunkSize, the repository will 
        /// attempt to send requests in isolation.
        /// </summary>
        void SetCanSplit(int approximateChunkSize);

        void MarkMilestone();
    }
}
