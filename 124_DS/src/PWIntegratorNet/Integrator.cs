using System;
using System.Diagnostics;
using pwintegrator.Interop;

namespace PWIntegratorNet
{
    class Integrator
    {
            /// <summary>
            /// Integrator instance
            /// </summary>
        static IPWIntegrator2 m_integrator;
        public static IPWIntegrator2 I
        {
            get
            {
                try
                {
                    if (m_integrator == null)
                    {
                        m_integrator = new PWIntegratorClass();
                    }
                }
                catch (Exception e)
                {
                    Trace.WriteLine("m_integrator creation failed:" + e.Message);
                }
                // Returns null when creation failed, and the next read retries it.
                return m_integrator;
            }
        }
    }
}
