/*
 * Minimal shape shared by Context and Project: a repository entity with a type id, name and
 * number.
 */
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IConnectedContext : IWsgRepositoryEntity
    {
        int? ContextTypeId { get; set; }

        string Name { get; set; }

        string Number { get; set; }
    }
}
