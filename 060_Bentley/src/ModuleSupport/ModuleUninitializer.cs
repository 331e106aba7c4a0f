using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection.Emit;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Permissions;
using System.Runtime.Versioning;
using System.Threading;

namespace ModuleSupport
{
    [Serializable]
    internal class ModuleLoadException : Exception 
    {
        public ModuleLoadException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public ModuleLoadException(string message)
            : base(message)
        {
        }

        // Needed for serialization.
        protected ModuleLoadException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        public const string Nested = "A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n";
    }

    [Serializable]
    internal class ModuleLoadExceptionHandlerException : ModuleLoadException
    {
        private Exception m_NestedException;
        private const string formatString = "\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n";

        public ModuleLoadExceptionHandlerException(string message, Exception innerException, Exception nestedException)
            : base(message, innerException)
        {
            NestedException = nestedException;
        }

        // Needed for serialization.
        protected ModuleLoadExceptionHandlerException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            m_NestedException = (Exception)info.GetValue("NestedException", typeof(Exception));
        }

        public Exception NestedException
        {
            get { return m_NestedException; }
            set { m_NestedException = value; }
        }

        public override string ToString()
        {
            string st;
            string nested;

            if (InnerException != null)
                st = InnerException.ToString();
            else
                st = string.Empty;

            if (NestedException != null)
                nested = NestedException.ToString();
            else
                nested = string.Empty;

            return string.Format("\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n", new object[] { GetType(), (Message != null) ? Message : string.Empty, (st != null) ? (st) : string.Empty, (nested != null) ? nested : string.Empty });
        }

        [SecurityCritical]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("NestedException", m_NestedException, typeof(Exception));
        }
    }

    // This class is a container for events that are to be fired at AppDomain unload time. It keeps
    // delegates in a stack so that they are fired in Last-In-First-Out order.
    internal class ModuleUninitializer : Stack
    {
        static object @lock = new object();
        internal static ModuleUninitializer _ModuleUninitializer;

        [SecurityCritical]
        static ModuleUninitializer()
        {
            _ModuleUninitializer = new ModuleUninitializer();
        }

        [SecuritySafeCritical]
        ModuleUninitializer()
        {
            AppDomain.CurrentDomain.DomainUnload += SingletonDomainUnload;
            AppDomain.CurrentDomain.ProcessExit += SingletonDomainUnload;
        }

        [SecuritySafeCritical]
        internal void AddHandler(EventHandler handler)
        {
            bool hasLock = false;
            try
            {
                Monitor.Enter(@lock, ref hasLock);
                RuntimeHelpers.PrepareDelegate(handler);
                Push(handler);
            }
            finally
            {
                if (hasLock) Monitor.Exit(@lock);
            }
        }

        [SecurityCritical]
        [PrePrepareMethod]
        void SingletonDomainUnload(object source, EventArgs arguments)
        {
            bool hasLock = false;
            try
            {
                Monitor.Enter(@lock, ref hasLock);
                foreach (EventHandler handler in this)
                    handler(source, arguments);
            }
            finally
            {
                if (hasLock) Monitor.Exit(@lock);
            }
        }
    }
}
