/*
 * Carries a file transfer's progress to event handlers as a settable integer percentage.
 */
using System;
namespace Bentley.Connect.Cloud.Interface
{
    public class FileTransferProgressEventArgs : EventArgs
    {
        /// <summary>
        /// The progress percentage.
        /// </summary>
        public int ProgressPercentage
        {
            get;
            set;
        }
    }
}
