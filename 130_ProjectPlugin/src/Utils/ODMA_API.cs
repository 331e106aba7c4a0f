/*
 * Declares the handler signature for print job status change notifications.
 */
using PwdiProject;
using PwdiProjectPresentation;

namespace ProjectPlugin.Utils
{
    public delegate void PrintJobStatusChanged( object Sender, PrintJobChangeEventArgs e );
}
