/*
 * Watches an export dialog through UI Automation. Initialize takes the dialog's window handle, its
 * automation elements and a native hook handler. Before subscribing to the Invoked events of the
 * browse and export buttons, it deletes the file named in the dialog's text box if DocStorage
 * recognises it. RemoveEventHandlers later detaches both subscriptions, using the delegates kept
 * in fields. GetSelectedProjectCount counts the checked rows of the dialog's list view.
 */
using System;
using System.Windows.Forms;
using System.Windows.Automation;
using System.IO;
using DS;

namespace PWRevitIntegr
{
    internal partial class BrowseBtnProcessor
    {
        unsafe HWND__* m_hExportDlg;
        unsafe ExportIFCWPFHookHandler* m_NativeWndHandler;
        /// <summary>
        /// Kept so that RemoveEventHandlers passes the same delegate instance that was registered,
        /// which UI Automation needs in order to remove it.
        /// </summary>
        AutomationEventHandler m_pBrowseClickHandler;
        AutomationEventHandler m_pExportClickHandler;
        AutomationElement m_pBrowseBtn;
        AutomationElement m_pExportBtn;
        AutomationElement m_pWnd;
        AutomationElement m_pListView;
        AutomationElement m_pTextBox;
        long m_lTimeOut;

        /// <summary>
        /// Flags the plugin to handle the export that the click starts; it does nothing else.
        /// </summary>
        private void OnExportBtnClick(Object pSrc, AutomationEventArgs pArgs)
        {
            RevitPlugin.Instance.HandleExportEvent = true;
        }

        /// <summary>
        /// Treats each control child of the list view as a row and each row's first control child
        /// as its check box; a row counts only when that cell supports TogglePattern and is On.
        /// Rows with no children or no toggle pattern are skipped, and an empty list returns 0.
        /// </summary>
        uint GetSelectedProjectCount()
        {
            int nItemsCount;
            AutomationElementCollection pRowElements, pColumnElements;
            uint SelectedElementsCount = 0;
            Object pPattern = null;
            PropertyCondition pControlCondition = new PropertyCondition(System.Windows.Automation.AutomationElement.IsControlElementProperty, true);
            pColumnElements = m_pListView.FindAll(TreeScope.Children, pControlCondition);
            
            //перебираем строчки
            nItemsCount = 0;
            // The guard is needed because the do-while body indexes the collection before it tests
            // the count.
            if (0 < pColumnElements.Count)
            {
                do
                {
                    //выбираем первую ячейку строчки
                    pRowElements = pColumnElements[nItemsCount].FindAll(TreeScope.Children, pControlCondition);
                    if (null != pRowElements && pRowElements.Count > 0)
                    {
                        // Reset for each row so that a pattern left over from an earlier row
                        // cannot be counted again.
                        pPattern = null;
                        pRowElements[0].TryGetCurrentPattern(System.Windows.Automation.TogglePattern.Pattern, out pPattern);
                        if (null != pPattern)
                        {
                            System.Windows.Automation.TogglePattern.TogglePatternInformation temp = ((System.Windows.Automation.TogglePattern)pPattern).Current;
                            if (temp.ToggleState == System.Windows.Automation.ToggleState.On)
                                ++SelectedElementsCount;
                        }
                    }
                    ++nItemsCount;
                }
                while (nItemsCount < pColumnElements.Count);
            }
            return SelectedElementsCount;
        }


        public unsafe BrowseBtnProcessor()
        {
            m_lTimeOut = 20000000;
            m_hExportDlg = null;

            m_NativeWndHandler = null;
            m_pBrowseClickHandler = null;
            m_pExportClickHandler = null;
            m_pBrowseBtn = null;
            m_pExportBtn = null;
            m_pListView = null;
            m_pTextBox = null;
            m_pWnd = null;
        }

        /// <summary>
        /// Must run before RemoveEventHandlers can do anything, because it fills the element and
        /// handler fields that the removal checks. The text box must support ValuePattern for the
        /// file check to run; otherwise that step is skipped.
        /// </summary>
        public unsafe void Initialize(HWND__* hWnd, AutomationElement pWnd, AutomationElement pBrowseBtn,
            AutomationElement pExportBtn, AutomationElement pListView, AutomationElement pTextBox,
            ExportIFCWPFHookHandler* handler
            )
        {
            m_NativeWndHandler = handler;
            m_hExportDlg = hWnd;
            m_pWnd = pWnd;
            m_pBrowseBtn = pBrowseBtn;
            m_pExportBtn = pExportBtn;
            m_pListView = pListView;
            m_pTextBox = pTextBox;

            //если вставленное имя файла принадлежит нашему файлу, удаляем этот файл
            string sVal;
            Object Pattern = null;
            if (m_pTextBox.TryGetCurrentPattern(System.Windows.Automation.ValuePattern.Pattern, out Pattern))
            {
                System.Windows.Automation.ValuePattern.ValuePatternInformation curValue = ((System.Windows.Automation.ValuePattern)Pattern).Current;
                sVal = curValue.Value;
                // The file is deleted only when IsPWFile returns OK and the path exists on disk;
                // any other text leaves the disk unchanged.
                if (DocStorage.Instance.IsPWFile(sVal) == ErrStatus.OK && File.Exists(sVal))
                    File.Delete(sVal);
            }

            AutomationEventHandler pBrowseHandler = this.OnBrowseBtnClick;
            m_pBrowseClickHandler = pBrowseHandler;
            Automation.AddAutomationEventHandler(System.Windows.Automation.InvokePattern.InvokedEvent, m_pBrowseBtn, TreeScope.Element, pBrowseHandler);

            AutomationEventHandler pExportHandler = this.OnExportBtnClick;
            m_pExportClickHandler = pExportHandler;
            Automation.AddAutomationEventHandler(System.Windows.Automation.InvokePattern.InvokedEvent, m_pExportBtn, TreeScope.Element, pExportHandler);
        }

        /// <summary>
        /// Each button is detached only when both its element and its handler are set, and both are
        /// then cleared. A second call, or a call before Initialize, therefore does nothing.
        /// </summary>
        public void RemoveEventHandlers()
        {
            if ((AutomationElement)null != m_pBrowseBtn && (System.MulticastDelegate)null != (System.MulticastDelegate)m_pBrowseClickHandler)
            {
                Automation.RemoveAutomationEventHandler(System.Windows.Automation.InvokePattern.InvokedEvent, m_pBrowseBtn, m_pBrowseClickHandler);
                m_pBrowseBtn = null;
                m_pBrowseClickHandler = null;
            }

            if ((AutomationElement)null != m_pExportBtn && (System.MulticastDelegate)null != (System.MulticastDelegate)m_pExportClickHandler)
            {
                Automation.RemoveAutomationEventHandler(System.Windows.Automation.InvokePattern.InvokedEvent, m_pExportBtn, m_pExportClickHandler);
                m_pExportBtn = null;
                m_pExportClickHandler = null;
            }
        }
    }
}
