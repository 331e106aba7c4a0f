/*
 * Checks whether a token can be exchanged, and exchanges it for a given scope.
 */
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public interface ITokenExchanger {
    Task<ExchangeableTokenResult> CanExchange();
    Task<string> ExchangeAsync(string scope);
}
