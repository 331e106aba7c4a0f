/*
 * Bundles what transmittal work reaches through one object: an operations object, upload handling,
 * a repository and the active ProjectWise datasource.
 */
using BTSTypes;

namespace Bentley.Deliverables.Gateway
{
    using ProjectWise;

    public interface ITransmittalLibrary
    {
        IOperations Operations { get; }

        /// <summary>
        /// Gets current datasource
        /// </summary>
        /// <returns></returns>
        Datasource GetActiveProjectWiseDatasource();

        IUploadClass Uploads { get; }

        IRepository Repository { get; }

    }
}
