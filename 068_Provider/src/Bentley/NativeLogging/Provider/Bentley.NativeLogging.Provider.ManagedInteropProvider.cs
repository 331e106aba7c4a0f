/*
 * Declares a managed logging provider and a per-logger context that holds a raw pointer to a
 * native ILogger. Both types use the standard dispose pattern: the public Dispose calls the
 * virtual Dispose(true) and then suppresses finalization.
 */
using System;
using System.Security;
using Bentley;
using Bentley.Logging;
using Bentley.Logging.Provider;
using Bentley.NativeLogging.Provider;

namespace Bentley.NativeLogging.Provider
{
    internal class NativeInteropProviderContext : Bentley.Logging.Provider.ILogProviderContext, System.IDisposable
    {
        /// <summary>
        /// Native logger pointer stored exactly as given to the constructor; nothing in this class
        /// reads or releases it.
        /// </summary>
        public unsafe ILogger* pLogger;

        public unsafe NativeInteropProviderContext(ILogger* plog)
        {
            this.pLogger = plog;
        }

        protected virtual void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }
    }

    public class NativeInteropProvider : ILogProvider, System.IDisposable
    {
        public NativeInteropProvider()
            : base()
        {
        }


        /// <summary>
        /// Returns 0 for any context, including null, and has no other effect.
        /// </summary>
        public virtual int destroyLogger(Bentley.Logging.Provider.ILogProviderContext pContext)
        {
            return 0;
        }

        protected virtual void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }
    }
}
