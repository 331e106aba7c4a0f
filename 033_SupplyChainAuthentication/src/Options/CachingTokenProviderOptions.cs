/*
 * Holds a single time-span setting that is passed to the caching providers' base constructor.
 */
using System;

namespace SupplyChain.Authentication.Options {
    public class CachingTokenProviderOptions {
        public TimeSpan CachingBuffer { get; set; }
    }
}
