// ReSharper disable CheckNamespace

using System;
using PwdiProjectPresentation.ProjectShare;

namespace PwdiProjectPresentation.Browsers
{
    public class PublishTypeDescr
    {
        public string Ext { get; set; }

        public string Description { get; set; }

        /// <summary>
        /// The extension follows an asterisk in parentheses: Description "Text" with Ext ".txt"
        /// gives "Text (*.txt)".
        /// </summary>
        public string DescriptionWithExt { get { return String.Format("{0} (*{1})", Description, Ext); } }
    }
}
