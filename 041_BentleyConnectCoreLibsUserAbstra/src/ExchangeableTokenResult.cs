/*
 * Carries the outcome of a token-exchange check: Success sets CanExchange true with a null Reason,
 * while Error sets it false and keeps the given reason.
 */
namespace Bentley.ConnectCoreLibs.User.Abstractions;

public sealed class ExchangeableTokenResult {
    public static ExchangeableTokenResult Success() => new(true, null);
    public static ExchangeableTokenResult Error(string reason) => new(false, reason);

    public ExchangeableTokenResult(bool canExchange, string reason) {
        CanExchange = canExchange;
        Reason = reason;
    }

    public bool CanExchange { get; }
    public string Reason { get; }
}
