/*
 * Temporarily makes a given native datasource handle the active one and, on Dispose, makes the
 * previously active handle active again. The constructor records both handles and activates the
 * new one only when it differs from the current one. Cleanup restores the old handle only when the
 * two differ, then nulls both, so a second Dispose does nothing.
 */
using System;
using System.Diagnostics;
using static ProjectWise.NativeMethods;

namespace ProjectWise
{
    /* Changes the current (active) datasource, restoring the old current datasource when done. */
    public unsafe class ActiveDatasourceSwitch : IDisposable
    {
        private void* PrevDatasource;
        private void* CurrentDatasource;

        /* Pushes the specified datasource and remembers the original one.
           WARNING: the caller must ensure the datasource lifetime exceeds that of this class. */
        public ActiveDatasourceSwitch(IntPtr datasource)
        {
            PrevDatasource = null;
            CurrentDatasource = null;

            void* selected = datasource.ToPointer();
            if (null == selected)
            {
                // Records a last-error code before throwing, because PwException builds its
                // message and ErrorId from the native last-error state.
                Error.SetLast(ErrorCode.NO_ACTIVE_DATASOURCE, null, null);
                throw new PwException();
            }

            void* prevDatasource = aaApi_GetActiveDatasource();
            PrevDatasource = prevDatasource;
            CurrentDatasource = selected;

            // Activation is skipped when the handle is already active; success means the call
            // returned the same handle it was given.
            if ((prevDatasource != selected) && 
                (selected != aaApi_ActivateDatasourceByHandle(selected)))
            {
                throw new PwException();
            }
        }

        private void cleanup()
        {
            void* prev = PrevDatasource;

            // Equal handles mean the constructor changed nothing, so there is nothing to restore;
            // after the first cleanup both are null, which also takes this path.
            if (prev != CurrentDatasource)
            {
                void* result = aaApi_ActivateDatasourceByHandle(prev);
                if (prev != result)
                {
                    Trace.TraceError("aaApi_ActivateDatasourceByHandle failed. PrevDatasource is {0}, CurrentDatasource is {1}",
                        new IntPtr(prev), new IntPtr(CurrentDatasource));
                    Debug.Assert(false);
                }
            }
            PrevDatasource = null;
            CurrentDatasource = null;
        }

        /// <summary>
        /// Restoring happens only when fromUserCode is true; a call with false leaves the active
        /// datasource unchanged.
        /// </summary>
        protected virtual void Dispose(bool fromUserCode)
        {
            if (fromUserCode)
            {
                cleanup();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }


    }
}
