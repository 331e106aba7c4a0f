/*
 * Process-wide registry of learning windows keyed by PdfLearnType: it keeps a per-type "do not
 * show again" flag and at most one open window per type. OpenLearnWindow closes any window of the
 * same type before it creates, sizes, positions and records a new one; TransmittalClosed closes
 * that window and forgets it. The singleton is created lazily and nothing here synchronizes
 * access.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Forms;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.WebUI.Dialogs;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Other;
using CefSharp;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.WebUI
{
    public class PdfReviewLearning
    {
        /// <summary>
        /// Created on first access through Instance.
        /// </summary>
        private static PdfReviewLearning s_instance;

        /// <summary>
        /// Held only in memory, so the flags are lost when the process ends.
        /// </summary>
        private Dictionary<PdfLearnType, bool> m_doNotShowAgainState = new Dictionary<PdfLearnType, bool>();
        private Dictionary<PdfLearnType, EmbeddedBrowserWindow> m_activeWindows = new Dictionary<PdfLearnType, EmbeddedBrowserWindow>();
        
        public static PdfReviewLearning Instance 
        {
            get
            {
                if (s_instance == null)
                {
                    s_instance = new PdfReviewLearning();
                }
                return s_instance;
            }
        }

        /// <summary>
        /// Visible windows are always shown; hidden ones are shown unless their flag is true. For
        /// example, isHidden true with no entry gives true, and isHidden true with an entry of true
        /// gives false.
        /// </summary>
        public bool ShouldShowPdfLearnWindow(bool isHidden, PdfLearnType learnType)
        {
            if (!isHidden)
            {
                return true;
            }

            if (!m_doNotShowAgainState.TryGetValue(learnType, out bool hide) || !hide)
            {
                return true;
            }

            return false;
        } 

        public void SetDoNotShowState(PdfLearnType learnType, bool state)
        {
            m_doNotShowAgainState[learnType] = state;
        }

        /// <summary>
        /// Does nothing when no window of that type is open.
        /// </summary>
        public void TransmittalClosed(PdfLearnType learnType)
        {
            if(m_activeWindows.TryGetValue(learnType, out var learnWindow))
            {
                learnWindow.Close();
                m_activeWindows.Remove(learnType);
            }
        }

        public void OpenLearnWindow(int pwProjectId, IntPtr hWndParent, ISessionManager sessionManager, PdfLearnType learnType, bool hiddenWindow)
        {
            // Without this Remove, the Add at the end would throw on the duplicate key.
            if (m_activeWindows.TryGetValue(learnType, out var learnWindow))
            {
                learnWindow.Close();
                m_activeWindows.Remove(learnType);
            }
            var actionData = new OtherUrlActionData();
            // Hidden windows get the non-portal variant of the learning URL.
            var isPortal = !hiddenWindow;
            actionData.Url = NavigationUrlGenerator.LearnPdfUrl(learnType, isPortal).AbsoluteUri;
            var window = EmbeddedBrowserWindowFactory.CreatePackageDlgImpl(
                actionData,
                pwProjectId, 
                hWndParent, 
                sessionManager, 
                hidden: hiddenWindow);

            WindowLocationDeterminer.RestoreSize(window);
            // Centers the window on the screen that holds the parent window.
            WindowLocationDeterminer.DetermineLocation(window, Screen.FromHandle(hWndParent), center: true);

            m_activeWindows.Add(learnType, window);
        }
    }
}
