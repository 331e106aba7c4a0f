/*
 * Registers the COM-visible connector for Office 15 and 16 and supplies the two version-specific
 * answers that OfficeConnectorBase needs.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using PWOfficeAddInImpl;

namespace PWOfficeAddIn
{
    [ComVisibleAttribute(true)]
    [ProgId("PWOfficeAddIn.Office15Connector")]
    [Guid("FF7F81BF-69BC-4b84-8F7A-83CAA52B391B")]
    public class Office15Connector : PWOfficeAddInImpl.OfficeConnectorBase 
    {
        public override string GetAddinProgId() { return "PWOfficeAddIn.ConnectProxy_15"; }
        /// <summary>
        /// Prefix test on the dotted version, so "16.0.1234.1000" passes and "14.0" fails.
        /// </summary>
        public override bool IsSupportedOfficeVersion(string version) { return version.StartsWith("15.0") || version.StartsWith("16.0"); }
    }
}
