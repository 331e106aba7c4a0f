/*
 * Abstracts the current UTC time, so a fixed clock can be supplied instead of the system one.
 */
using System;

namespace SupplyChain.Authentication.Internal {
    public interface IDateTimeProvider {
        DateTime UtcNow { get; }
    }
}
