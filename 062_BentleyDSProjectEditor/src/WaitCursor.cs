/*
 * Shows the wait cursor for the lifetime of an instance. The constructor saves
 * Mouse.OverrideCursor and sets Cursors.Wait, and Dispose puts the saved cursor back, so nested
 * using blocks restore the cursors in reverse order.
 */
using System;
using System.Windows.Controls;
using System.Windows.Input;

namespace Bentley.DSProjectEditor
{
    public class WaitCursor : IDisposable
    {
        private Cursor _previousCursor;

        public WaitCursor()
        {
            _previousCursor = Mouse.OverrideCursor;

            Mouse.OverrideCursor = Cursors.Wait;
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Mouse.OverrideCursor = _previousCursor;
            }
        }

        #endregion
    }
}
