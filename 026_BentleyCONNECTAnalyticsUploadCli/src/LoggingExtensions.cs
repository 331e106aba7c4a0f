namespace Bentley.CONNECT.Analytics.UploadClient
{
    using Bentley.Logging;
    using System;
    using System.Reflection;
    using log4net;

    /// <summary>
    /// Provides GetLogger extension method that returns logger instance scoped to caller's class
    /// </summary>
    public static class LoggingExtensions
    {
        /// <summary>
        /// Constructs an ILogger for the provided receiving instance and calling method.
        /// </summary>
        /// <typeparam name="T">A class type to use as the Name component of the logger.  Separate instances of the given type will resolve to the same ILogger instance.  Use ContextualLogger.Get() if creating a logger from a static member.</typeparam>
        /// <param name="obj"></param>
        /// <param name="method"></param>
        /// <returns>An instance of Bentley.Logging.ILogger populated with an appropriate Logger-Name and log4net NDC value.</returns>
        public static ILogger GetLogger<T>(this T obj, MethodBase method) where T: class
        {
            return ContextualLogger<T>.Get(method.Name);
        }

        /// <summary>
        /// Invokes a function and logs trace messages on entry and leave.
        /// </summary>
        /// <typeparam name="TRet"></typeparam>
        /// <typeparam name="TObj"></typeparam>
        /// <param name="obj"></param>
        /// <param name="method"></param>
        /// <param name="function"></param>
        /// <returns></returns>
        public static TRet InvokeLoggingErrors<TRet, TObj>(this TObj obj, MethodBase method, Func<TRet> function) where TObj : class
        {
            ILogger logger = ContextualLogger<TObj>.Get(method.Name);

            logger.trace("Enter");
            TRet ret;
            try
            {
                ret = function();
            }
            catch (Exception e)
            {
                logger.error("Exception: {0}", e.Message);
                throw;
            }
            logger.trace("Leave");

            return ret;
        }

        /// <summary>
        /// Invokes a function logging trace messages on entry and leave.
        /// </summary>
        /// <typeparam name="TRet"></typeparam>
        /// <typeparam name="TObj"></typeparam>
        /// <param name="obj"></param>
        /// <param name="method"></param>
        /// <param name="context"></param>
        /// <param name="function"></param>
        public static TRet InvokeLoggingErrors<TRet, TObj>(this TObj obj, MethodBase method, string context, Func<TRet> function) where TObj : class
        {
            ILogger logger = ContextualLogger<TObj>.Get(method.Name);

            logger.trace("Enter [{0}]", context);
            TRet ret;
            try
            {
                ret = function();
            }
            catch (Exception e)
            {
                logger.error("Exception [{0}]: {1}", context, e.Message);
                throw;
            }
            logger.trace("Leave [{0}]", context);

            return ret;
        }

        /// <summary>
        /// Executes an action logging trace messages on entry and leave.
        /// </summary>
        /// <typeparam name="TObj"></typeparam>
        /// <param name="obj"></param>
        /// <param name="method"></param>
        /// <param name="action"></param>
        public static void InvokeLoggingErrors<TObj>(this TObj obj, MethodBase method, Action action) where TObj : class
        {
            ILogger logger = ContextualLogger<TObj>.Get(method.Name);

            logger.trace("Enter");
            try
            {
                action();
            }
            catch (Exception e)
            {
                logger.error("Exception:{0}", e.Message);
                throw;
            }
            logger.trace("Leave");
        }

        /// <summary>
        /// Executes an action logging trace messages on entry and leave.
        /// </summary>
        /// <typeparam name="TObj"></typeparam>
        /// <param name="obj"></param>
        /// <param name="method"></param>
        /// <param name="context"></param>
        /// <param name="action"></param>
        public static void InvokeLoggingErrors<TObj>(this TObj obj, MethodBase method, string context, Action action) where TObj : class
        {
            ILogger logger = ContextualLogger<TObj>.Get(method.Name);

            logger.trace("Enter [{0}]", context);
            try
            {
                action();
            }
            catch (Exception e)
            {
                logger.error("Exception [{0}]: {1}", context, e.Message);
                throw;
            }
            logger.trace("Leave [{0}]", context);
        }
    }

    /// <summary>
    /// Represents an ILogger instance with contextual Name and NDC values.
    /// </summary>
    public abstract class ContextualLogger<T> where T : class
    {
        /// <summary>
        /// Retrieves a contextual logger instance for a class type and function.
        /// </summary>
        /// <param name="memberName"></param>
        /// <returns></returns>
        public static ILogger Get(string memberName = "")
        {
            return new WrappedLogger(LoggerCache<T>.Instance, memberName);
        }

        private class WrappedLogger : ILogger
        {
            IDisposable MyContext { get { return ThreadContext.Stacks["NDC"].Push(String.Format("{0}", m_memberName)); } }

            private readonly ILogger m_logger;
            private readonly string m_memberName;

            public WrappedLogger(ILogger logger, string memberName)
            {
                m_logger = logger;
                m_memberName = memberName;
            }

            public bool isSeverityEnabled(SEVERITY sev)
            {
                return m_logger.isSeverityEnabled(sev);
            }

            public int message(SEVERITY sev, string msg)
            {
                using (MyContext)
                {
                    return m_logger.message(sev, msg);
                }
            }

            public int message(SEVERITY sev, string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.message(sev, msg, args);
                }
            }

            public int message(string nameSpace, SEVERITY sev, string msg)
            {
                using (MyContext)
                {
                    return m_logger.message(nameSpace, sev, msg);
                }
            }

            public int message(string nameSpace, SEVERITY sev, string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.message(nameSpace, sev, msg, args);
                }
            }

            public int fatal(string msg)
            {
                using (MyContext)
                {
                    return m_logger.fatal(msg);
                }
            }

            public int fatal(string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.fatal(msg, args);
                }
            }

            public int error(string msg)
            {
                using (MyContext)
                {
                    return m_logger.error(msg);
                }
            }

            public int error(string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.error(msg, args);
                }
            }

            public int warning(string msg)
            {
                using (MyContext)
                {
                    return m_logger.warning(msg);
                }
            }

            public int warning(string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.warning(msg, args);
                }
            }

            public int info(string msg)
            {
                using (MyContext)
                {
                    return m_logger.info(msg);
                }
            }

            public int info(string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.info(msg, args);
                }
            }

            public int debug(string msg)
            {
                using (MyContext)
                {
                    return m_logger.debug(msg);
                }
            }

            public int debug(string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.debug(msg, args);
                }
            }

            public int trace(string msg)
            {
                using (MyContext)
                {
                    return m_logger.trace(msg);
                }
            }

            public int trace(string msg, params object[] args)
            {
                using (MyContext)
                {
                    return m_logger.trace(msg, args);
                }
            }
        }
    }

    internal static class LoggerCache<T> where T : class 
    {
        private static readonly object s_lock = new Object();
        private static ILogger s_logger;

        public static ILogger Instance
        {
            get
            {
                lock (s_lock)
                {
                    if (s_logger != null)
                        return s_logger;

                    // Handle generic types specially to remove reflection gibberish "+type" suffix.
                    string name = GetFriendlyName(typeof(T));
                    var plusidx = name.LastIndexOf("+", StringComparison.Ordinal);
                    if (plusidx > 0)
                        name = name.Substring(0, plusidx);

                    s_logger = LoggerFactory.createLogger(name);

                    return s_logger;
                }
            }
        }

        private static string GetFriendlyName(Type type)
        {
            if (type.IsGenericType)
            {
                return type.FullName.Split('`')[0];
            }
            return type.FullName;
        }
    }
}
