/*
 * Lazily creates one shared COM integrator object and hands it out through a static property.
 */
using System;
using pwintegrator.Interop;
using System.Diagnostics;

namespace PWIntegratorNet
{
    class Integrator
    {
        private static IPWIntegrator2 m_integrator = null;
        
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
                catch (Exception ex)
                {
                    // On failure the field stays null, so null is returned and the next access
                    // tries creation again.
                    System.Diagnostics.Trace.WriteLine("m_integrator creation failed:" + ex.Message);
                }
                return m_integrator;
            }
        }
    }
}
