/*
 * Keeps a process-wide registry of cancellation sources keyed by a new Guid. Register creates a
 * source and returns its id. Get and Cancel look a source up by that id, and Remove drops it. All
 * access goes through one lock, so callers on different threads share the dictionary.
 */
using Microsoft.Azure.Storage.Blob;
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using System.Threading;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public static class CancellationTokens
    {
        private static readonly object s_tokensLock = new object();

        private static readonly Dictionary<Guid, CancellationTokenSource> s_tokens =
            new Dictionary<Guid, CancellationTokenSource>();

        public static Guid Register()
        {
            var cts = new CancellationTokenSource();
            var id = Guid.NewGuid();

            lock (s_tokensLock)
            {
                s_tokens.Add(id, cts);
            }

            return id;
        }

        public static void Remove(Guid id)
        {
            lock (s_tokensLock)
            {
                s_tokens.Remove(id);
            }
        }

        /// <summary>
        /// Returns null for an unknown or removed id, not an exception.
        /// </summary>
        public static CancellationToken? Get(Guid id)
        {
            lock (s_tokensLock)
            {
                if (!s_tokens.TryGetValue(id, out var cts))
                    return null;
                return cts.Token;
            }
        }

        /// <summary>
        /// An unknown id is silently ignored.
        /// </summary>
        public static void Cancel(Guid id)
        {
            lock (s_tokensLock)
            {
                if (s_tokens.TryGetValue(id, out var cts))
                    cts.Cancel();
            }
        }
    }
}
