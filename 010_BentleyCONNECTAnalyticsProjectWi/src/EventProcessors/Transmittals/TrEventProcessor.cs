/*
 * Binds the multi-phase processor base to the transmittal hooked table collection, passing on the
 * connection set, the batch size and a scope that defaults to everything.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals
{
    internal class TrEventProcessor : MultiPhaseEventProcessorBase
    {
        public TrEventProcessor(IConnectionSet connectionSet, uint batchSize, ScopeFlags scope = ScopeFlags.IncludeEverything)
                : base(HookedTableCollection.Tms, connectionSet, batchSize, scope)
        {
        }
    }
}
