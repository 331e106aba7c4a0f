/*
 * Declares the contract that a custom events processor exposes to COM. OfficeConnectorBase passes
 * it the ribbon, lets it extend the ribbon XML, forwards control callbacks to it and merges the
 * answers it returns.
 */
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace PWOfficeAddIn
{
    [ComVisibleAttribute(true)]
    public interface CustomEventsProcessorInt
    {
	    void Initialize(object officeApplication, object parentEventsProc);
        void SetRibbonUI(object ribbonUICtl);
        void InvalidateRibbonCtls();
        /// <summary>
        /// Receives the ribbon XML built so far and returns it, possibly with its own controls
        /// added. The result is handed on to the next processor.
        /// </summary>
        string GetCustomRibbonUI(string ribbonID, string inRibbonXml);
        void SetResourceCulture(string cultureCode);
        bool GetRibbonButtonEnabled(IRibbonControl control);
        void OnRibbonButtonClick(IRibbonControl control);
        void OnRibbonDropDownChange(IRibbonControl control, string text, int index);
        string GetRibbonComboItemText(IRibbonControl control, int index);
        int GetRibbonComboCount(IRibbonControl control);
        int GetRibbonComboSelItem(IRibbonControl control);
        string GetRibbonCtlSupertipText(IRibbonControl control);
        void OnDocumentOpened();
        void OnDocumentSaved();
        void OnDocumentSavedAs();
    }
}
