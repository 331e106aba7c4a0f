/*
 * Defines the exceptions raised when a module fails to load; one of them also carries a second
 * exception thrown while the first was being handled. It also keeps a process-wide stack of
 * handlers that run when the AppDomain unloads or the process exits. ModuleUninitializer's static
 * constructor builds the single instance, which subscribes one delegate to both events. AddHandler
 * pushes handlers under a shared lock, and the unload path runs them under the same lock, newest
 * first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security;
using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Runtime.ConstrainedExecution;
using System.Runtime.CompilerServices;
using System.Security.Permissions;

#pragma warning disable 1591

namespace b
{
    #region ModuleLoadException
    /// <summary>
    /// Exception occurs when a module failed to load.
    /// </summary>
    [Serializable]
    internal class ModuleLoadException : Exception
    {
        public const string Nested = "A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n";

        /// <summary>
        /// Serialization constructor, which lets this [Serializable] exception be rebuilt from a
        /// SerializationInfo.
        /// </summary>
        protected ModuleLoadException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        public ModuleLoadException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public ModuleLoadException(string message)
            : base(message)
        {
        }
    }
    #endregion

    #region ModuleLoadExceptionHandlerException
    [Serializable]
    internal class ModuleLoadExceptionHandlerException : ModuleLoadException
    {
        /// <summary>
        /// Placeholders: {0} is the type, {1} the message, {2} the primary (inner) exception text
        /// and {3} the nested exception text.
        /// </summary>
        private const string formatString =
"\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n";

        protected ModuleLoadExceptionHandlerException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            const string nestedExceptionKey = "NestedException";
            // This key must stay equal to the one GetObjectData writes, or GetValue throws during
            // deserialization.
            NestedException = (Exception)info.GetValue(nestedExceptionKey, typeof(Exception));
        }

        public ModuleLoadExceptionHandlerException(string message, Exception innerException, Exception nestedException)
            : base(message, innerException)
        {
            NestedException = nestedException;
        }

        public Exception NestedException
        {
            get;
            set;
        }

        public override string ToString()
        {
            // A missing exception becomes an empty string, so its section prints empty instead of
            // failing.
            string innerString = InnerException != null ? InnerException.ToString() : String.Empty;
            string nestedString = NestedException != null ? NestedException.ToString() : String.Empty;
            return String.Format(
                formatString,
                GetType(),
                Message ?? String.Empty,
                innerString ?? String.Empty,
                nestedString ?? String.Empty);
        }

        [SecurityCritical]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // Base data is written first, then the nested exception is added under its own key.
            base.GetObjectData(info, context);
            const String nestedExceptionKey = "NestedException";
            info.AddValue(nestedExceptionKey, NestedException, typeof(Exception));
        }
    }
    #endregion

    #region ModuleUninitializer
    internal class ModuleUninitializer : Stack
    {
        /// <summary>
        /// Shared by SingletonDomainUnload and AddHandler, so pushing a handler and running the
        /// handlers never overlap.
        /// </summary>
        static object @lock;
        static internal ModuleUninitializer _ModuleUninitializer;

        [SecurityCritical]
        unsafe static ModuleUninitializer()
        {
            @lock = new Object();
            _ModuleUninitializer = new ModuleUninitializer();
        }

        [SecuritySafeCritical]
        ModuleUninitializer()
        {
            EventHandler uninitializer = new EventHandler(this.SingletonDomainUnload);
            AppDomain.CurrentDomain.DomainUnload += uninitializer;
            AppDomain.CurrentDomain.ProcessExit  += uninitializer;
        }

        [SecurityCritical, PrePrepareMethod]
        void SingletonDomainUnload(Object source, EventArgs arguments)
        {
            // The lock provided for the domain unload event is asynchronous so
            //  there may still be contention and we can't have more than 1 thread executing a
            //  critical piece of code or all hell could break loose.
            bool lockTaken = false;
            // Marks the following try block as a constrained execution region, so its finally is
            // prepared ahead of time and still runs under resource pressure.
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                RuntimeHelpers.PrepareConstrainedRegions();
                    // The ref overload sets lockTaken only once the lock is held, so finally
                    // releases the lock only if it was acquired.
                    Monitor.Enter(@lock, ref lockTaken);

                // A Stack enumerates from the top, so handlers run in reverse order of AddHandler,
                // last added first, and they stay on the stack afterwards.
                foreach (EventHandler handler in this)
                {
                    // An exception from a handler ends the loop and skips the handlers below it;
                    // finally still releases the lock.
                    handler(source, arguments);
                }
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(@lock);
            }
        }


        [SecuritySafeCritical]
        internal void AddHandler(EventHandler handler)
        {
            // The lock provided for the domain unload event is asynchronous so
            //  there may still be contention and we can't have more than 1 thread executing a
            //  critical piece of code or all hell could break loose.
            bool lockTaken = false;
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                RuntimeHelpers.PrepareConstrainedRegions();
                Monitor.Enter(@lock, ref lockTaken);

                // Prepares the handler in advance so that it can be called from the constrained
                // region at unload.
                RuntimeHelpers.PrepareDelegate(handler);
                this.Push(handler);
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(@lock);
            }
        }
    }
    #endregion
}
