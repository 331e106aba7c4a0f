using System;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class RequestCloseEventArgs : EventArgs
    {
        public RequestCloseEventArgs(bool dialogResult)
        {
            DialogResult = dialogResult;
        }

        /// <summary>
        /// Gets dialog result
        /// true - successful
        /// false - cancel
        /// </summary>
        public bool DialogResult { get; private set; }
    }
}
