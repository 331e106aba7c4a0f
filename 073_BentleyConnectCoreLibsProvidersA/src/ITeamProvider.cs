using Bentley.ConnectCoreLibs.Providers.Abstractions.ConnectedContextModels;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// The team provider.
    /// </summary>
    public interface ITeamProvider : IBaseProvider
    {
        /// <summary>
        /// Gets my team.
        /// </summary>
        /// <returns>The <see cref="Task"/>.</returns>
        Task<Team> GetMyTeamAsync();

        /// <summary>
        /// Gets teams by ultimate ref ids.
        /// </summary>
        /// <param name="ultimateRefIds">
        /// The ultimate ref ids.
        /// </param>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        Task<IEnumerable<Team>> GetTeamsByUltimateRefIdsAsync(IList<string> ultimateRefIds);

        /// <summary>
        /// Gets team by id.
        /// </summary>
        /// <param name="teamId">
        /// The team id.
        /// </param>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        Task<Team> GetTeamByIdAsync(string teamId);
    }
}
