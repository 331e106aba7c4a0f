/*
 * Defines the managed base class that a logging provider derives from. Subclasses implement the
 * abstract operations, whose integer results use 0 (Status.Success) for success, and CreateLogger
 * hands back a context through its ref argument. The class exposes its native proxy pointer as
 * Handle and follows the standard disposable pattern.
 */
using System;
using System.Runtime.InteropServices;

namespace Bentley.ProjectWise.Logging.Managed
{
    public abstract class Status
    {
        public const int Success = 0;

        public Status()
        {
        }
    }

    public abstract partial class LogProviderBase : IDisposable
    {
        /// <summary>
        /// Starts as null, in which case Handle returns IntPtr.Zero.
        /// </summary>
        unsafe private LogProviderProxy*    m_pProviderProxy = null;
        public abstract int             Initialize();
        public abstract int             Uninitialize();
        public abstract int             CreateLogger( string nameSpace, ref IntPtr context );
        public abstract int             DestroyLogger( IntPtr context );
        public abstract void            LogMessage( IntPtr context, SEVERITY severity, string message );
        public abstract int             SetOption( string attribName, string attribValue );
        public abstract int             GetOption( string attribName, ref string attribValue );
        public abstract int             SetSeverity( string nameSpace, SEVERITY severity );
        [return: MarshalAs(UnmanagedType.U1)]
        public abstract bool            IsSeverityEnabled( IntPtr context, SEVERITY severity );

        public    unsafe virtual IntPtr Handle { get { return (IntPtr)m_pProviderProxy; } }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Cleanup runs only on the explicit Dispose path, so a call with false does nothing
            // here.
            if (disposing)
                unmanaged_dispose();
        }
    }
}
