using System;

namespace PwdiProjectPresentation.ProjectPresentation
{
    public class HyperLinkEventArgs : EventArgs
    {
        public string text;
    }
}
