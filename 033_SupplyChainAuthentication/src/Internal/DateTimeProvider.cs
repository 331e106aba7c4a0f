/*
 * Supplies the real system clock in UTC behind the clock abstraction.
 */
using System;

namespace SupplyChain.Authentication.Internal {
    public class DateTimeProvider : IDateTimeProvider {
        public DateTime UtcNow => DateTime.UtcNow;
    }
}
