/*
 * Holds a Monitor lock on the given object from construction until Dispose, for use in a using
 * block; Dispose must run on the thread that acquired the lock.
 */
using System;
using System.Threading;

internal class Lock : IDisposable
{
    private object m_pObject;

    public Lock(object pObject)
    {
        m_pObject = pObject;
        Monitor.Enter(m_pObject);
    }

    private void Unlock()
    {
        Monitor.Exit(m_pObject);
    }

    protected virtual void Dispose(bool fromUserCode)
    {
        if (fromUserCode)
        {
            Unlock();
        }
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
