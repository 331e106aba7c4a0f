/*
 * Builds a custom tab and panel in Revit's ribbon and keeps its buttons in step with the active
 * document and the integration settings. InitializeItems finds or creates the tab. It then builds
 * the panel through CreatePanel and UIPanel, adds the push buttons, attaches a command handler and
 * key tips, and subscribes to the tab's PropertyChanged event. ValidateItems enables or disables
 * the document buttons using records looked up in DS.DocStorage. The static integration-state
 * button is shared by the static methods, so UpdateIntegrationState and SetToolTip only work after
 * InitializeItems has created it. Destroy removes the subscription that InitializeItems added.
 */
using System;
using System.IO;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using System.Windows.Resources;
using System.Windows;
using System.Windows.Threading;
using System.Windows.Media;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Windows;

namespace PWRevitIntegr
{
    /// <summary>
    /// Owns the ribbon tab subscription and the buttons whose enabled state depends on the current
    /// document.
    /// </summary>
    public class RevitUI
    {
        #region Private members

        /// <summary>
        /// Assigned only at the end of InitializeItems, and only when the panel was created;
        /// Destroy reads it to unsubscribe.
        /// </summary>
        private RibbonTab m_rbTab;
        /// <summary>
        /// Enabled or disabled by ValidateItems depending on whether a stored document record
        /// exists and on its type.
        /// </summary>
        private Autodesk.Revit.UI.PushButton m_pbDocProp;
        private Autodesk.Revit.UI.PushButton m_pbReloadXref;
        private Autodesk.Revit.UI.PushButton m_pbUpdateServerCopy;
        /// <summary>
        /// Static so that the static methods below can reach the button without an instance; each
        /// new RevitUI resets it to null.
        /// </summary>
        private static Autodesk.Revit.UI.PushButton m_pbIntegrationState;
        private bool m_bIsCurrentDocFamily;
        private bool m_bIslastDocIsFamily;
        private bool m_bIsRibbonProcessedForFamily;

        /// <summary>
        /// Assigned as the CommandHandler of each RibbonButton found on the panel.
        /// </summary>
        private RevitCustomCMDHandler m_Handler;

        /// <summary>
        /// Kept in a field so that Destroy removes exactly the same delegate instance that
        /// InitializeItems added.
        /// </summary>
        private System.ComponentModel.PropertyChangedEventHandler m_pPropertyChangedDelegate;

        #endregion

        #region Constructor 

        public RevitUI()
        {
            m_rbTab = null;
            m_bIsCurrentDocFamily = false;
            m_bIslastDocIsFamily = false;
            m_bIsRibbonProcessedForFamily = false;

            m_pPropertyChangedDelegate = new System.ComponentModel.PropertyChangedEventHandler(PropertyChangedHandler);

            // Clears the shared static button; it stays null until InitializeItems adds the
            // integration button.
            m_pbIntegrationState = null;
        }

        #endregion

        #region Public Interface

        public void InitializeItems(UIControlledApplication pApplication)
        {
            Autodesk.Windows.RibbonPanel windowspanel = null;

            // The assembly path serves two purposes: it is the assembly Revit loads each command
            // class from, and its file name gives the pack URI component.
            string sMyName = Assembly.GetExecutingAssembly().Location;

            string sImgDir = "pack://application:,,,/" + Path.GetFileNameWithoutExtension(sMyName) + ";component/";

            // A tab whose title matches the localized tab name is reused; a new tab is created
            // only if none matches.
            RibbonTab rbTab = GetBentleyTab();

            if (null == rbTab)
            {
                // The new tab is appended to Revit's ribbon tab collection, which is cast so that
                // Add can be called on it.
                rbTab = new RibbonTab();
                rbTab.Id = "PWRevitIntegr_ID";
                rbTab.Title = DS.LocalizedStrings.RibbonTabName;
                rbTab.KeyTip = Constants.BentleyRibKeyTip;
                ((System.Collections.ObjectModel.Collection<RibbonTab>)UIFramework.RevitRibbonControl.RibbonControl.Tabs).Add(rbTab);
            }

            // Returns the Revit API wrapper used to add buttons and, through the ref argument, the
            // underlying Autodesk.Windows panel used below for command handlers and key tips.
            Autodesk.Revit.UI.RibbonPanel panel = CreatePanel(rbTab, DS.LocalizedStrings.RibbonPanelName, ref windowspanel);

            if (null != panel)
            {
                // Revit instantiates this class to decide whether each button is available; every
                // button on the panel uses it.
                string sAvailabilityClass = "PWRevitIntegr.CustomCommandsEnabler";

                // Buttons appear in the panel in the order AddItem is called; the localized text
                // is used both as the button name and as its displayed text.
                PushButtonData pushData4 = new PushButtonData(DS.LocalizedStrings.RibbonBtnOpenLocalProject,
                                                     DS.LocalizedStrings.RibbonBtnOpenLocalProject,
                                                     sMyName, "PWRevitIntegr.OpenLocalProject");
                pushData4.AvailabilityClassName = sAvailabilityClass;
                pushData4.ToolTip = DS.LocalizedStrings.RibbonBtnOpenLocalProjectToolTip;
                pushData4.Image = GetBitmapImageFromResources(sImgDir + Constants.OpenLocalProjectImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pushData4.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.OpenLocalProjectImage + Constants.PNGExtension);

                // The returned item is not kept, because ValidateItems never toggles this button.
                panel.AddItem(pushData4);

                PushButtonData pushData = new PushButtonData(DS.LocalizedStrings.RibbonBtnReloadXref,
                                                             DS.LocalizedStrings.RibbonBtnReloadXref,
                                                             sMyName, "PWRevitIntegr.ReloadXref");
                pushData.ToolTip = DS.LocalizedStrings.RibbonBtnReloadXrefToolTip;
                pushData.Image = GetBitmapImageFromResources(sImgDir + Constants.ReloadLinkImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pushData.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.ReloadLinkImage + Constants.PNGExtension);
                pushData.AvailabilityClassName = sAvailabilityClass;

                // The returned item is cast and stored so that ValidateItems can enable or disable
                // it later.
                m_pbReloadXref = (Autodesk.Revit.UI.PushButton)panel.AddItem(pushData);

                PushButtonData pushData1 = new PushButtonData(DS.LocalizedStrings.RibbonBtnUpdateServerCopy,
                                                             DS.LocalizedStrings.RibbonBtnUpdateServerCopy,
                                                             sMyName, "PWRevitIntegr.UpdateServerCopy");
                pushData1.ToolTip = DS.LocalizedStrings.RibbonBtnUpdateServerCopyToolTip;
                pushData1.Image = GetBitmapImageFromResources(sImgDir + Constants.UpdateServerCopyImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pushData1.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.UpdateServerCopyImage + Constants.PNGExtension);
                pushData1.AvailabilityClassName = sAvailabilityClass;

                m_pbUpdateServerCopy = (Autodesk.Revit.UI.PushButton)panel.AddItem(pushData1);

                PushButtonData pushData2 = new PushButtonData(DS.LocalizedStrings.RibbonBtnDocProp,
                                                             DS.LocalizedStrings.RibbonBtnDocProp,
                                                             sMyName, "PWRevitIntegr.DocProperties");
                pushData2.ToolTip = DS.LocalizedStrings.RibbonBtnDocPropToolTip;
                pushData2.Image = GetBitmapImageFromResources(sImgDir + Constants.DocPropImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pushData2.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.DocPropImage + Constants.PNGExtension);
                pushData2.AvailabilityClassName = sAvailabilityClass;

                m_pbDocProp = (Autodesk.Revit.UI.PushButton)panel.AddItem(pushData2);

                PushButtonData pushData3 = new PushButtonData(DS.LocalizedStrings.RibbonBtnEnableIntegration,
                                                             DS.LocalizedStrings.RibbonBtnEnableIntegration,
                                                             sMyName, "PWRevitIntegr.SwitchDMSOFF");
                pushData3.ToolTip = DS.LocalizedStrings.RibbonBtnEnableIntegrationToolTip;
                pushData3.Image = GetBitmapImageFromResources(sImgDir + Constants.SwitchIntegrationImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pushData3.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.SwitchIntegrationImage + Constants.PNGExtension);
                pushData3.AvailabilityClassName = sAvailabilityClass;

                // The field must be assigned before UpdateIntegrationState runs, because that
                // method writes to this button directly.
                m_pbIntegrationState = (Autodesk.Revit.UI.PushButton)panel.AddItem(pushData3);
                UpdateIntegrationState();

                PushButtonData optionsData = new PushButtonData(DS.LocalizedStrings.RibbonBtnOpt,
                                                             DS.LocalizedStrings.RibbonBtnOpt,
                                                             sMyName, "PWRevitIntegr.Options");

                optionsData.ToolTip = DS.LocalizedStrings.RibbonBtnOptToolTip;
                optionsData.Image = GetBitmapImageFromResources(sImgDir + Constants.OptionsImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                optionsData.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.OptionsImage + Constants.PNGExtension);
                optionsData.AvailabilityClassName = sAvailabilityClass;

                panel.AddItem(optionsData);

                PushButtonData helpData = new PushButtonData(DS.LocalizedStrings.RibbonBtnHelp,
                                                             DS.LocalizedStrings.RibbonBtnHelp,
                                                             sMyName, "PWRevitIntegr.Help");

                helpData.ToolTip = DS.LocalizedStrings.RibbonBtnHelpToolTip;
                helpData.Image = GetBitmapImageFromResources(sImgDir + Constants.HelpImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                helpData.LargeImage = GetBitmapImageFromResources(sImgDir + Constants.HelpImage + Constants.PNGExtension);
                helpData.AvailabilityClassName = sAvailabilityClass;

                panel.AddItem(helpData);

                // From this point on, PropertyChangedHandler keeps the tab visible.
                rbTab.PropertyChanged += m_pPropertyChangedDelegate;

                // Initialize the command manager                 
                m_Handler = new RevitCustomCMDHandler();

                // windowspanel is set only when CreatePanel succeeded. The exact-type test skips
                // items that are subclasses of RibbonButton.
                if (null != windowspanel)
                {
                    for (int i = 0; i < windowspanel.Source.Items.Count; i++)
                    {
                        if (windowspanel.Source.Items[i].GetType() == typeof(RibbonButton))
                        {
                            (windowspanel.Source.Items[i] as RibbonButton).CommandHandler = m_Handler;
                        }
                    }
                }

                // Stored so that Destroy can unsubscribe from the same tab.
                m_rbTab = rbTab;

                RibbonPanelCollection lRibbonPCol = rbTab.Panels;

                for (int i = 0; i < lRibbonPCol.Count; i++)
                {
                    Autodesk.Windows.RibbonPanel lRibbonPan = lRibbonPCol[i];
                    // Only the first panel whose title matches gets key tips; the break below
                    // stops the search.
                    if (lRibbonPan.Source.Title == DS.LocalizedStrings.RibbonPanelName)
                    {
                        // Update KeyTips
                        for (int j = 0; j < lRibbonPan.Source.Items.Count; j++)
                        {
                            Autodesk.Windows.RibbonItem lRibbonItem = lRibbonPan.Source.Items[j];

                            // Items are matched by their displayed text. The integration button
                            // matches either the enable or the disable text, because
                            // UpdateIntegrationState switches its caption.
                            if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnReloadXref)
                            {
                                lRibbonItem.KeyTip = Constants.ReloadLinkKeyTip;
                            }
                            else if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnDocProp)
                            {
                                lRibbonItem.KeyTip = Constants.DocPropKeyTip;
                            }
                            else if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnOpt)
                            {
                                lRibbonItem.KeyTip = Constants.OptionsKeyTip;
                            }
                            else if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnUpdateServerCopy)
                            {
                                lRibbonItem.KeyTip = Constants.UpdateServerCopyKeyTip;
                            }
                            else if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject)
                            {
                                lRibbonItem.KeyTip = Constants.OpenLocalProjectKeyTip;
                            }
                            else if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnEnableIntegration ||
                                     lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnDisableIntegration)
                            {
                                lRibbonItem.KeyTip = Constants.IntegrationStateKeyTip;
                            }
                            else if (lRibbonItem.Text == DS.LocalizedStrings.RibbonBtnHelp)
                            {
                                lRibbonItem.KeyTip = Constants.HelpKeyTip;
                            }
                        }
                        break;
                    }
                }
            }
        }

        public void Destroy()
        {
            // Must match the += in InitializeItems; m_rbTab is set only when InitializeItems
            // created the panel.
            m_rbTab.PropertyChanged -= m_pPropertyChangedDelegate;
        }

        public void ValidateItems(Document pDocument)
        {
            // A zero ID disables the three document buttons; in that branch the integration button
            // is left as it was.
            IntPtr hAppID = Utils.GetDocumentID(pDocument);

            DS.DsDocument lDoc;

            if (IntPtr.Zero == hAppID)
            {
                m_pbDocProp.Enabled = false;
                m_pbReloadXref.Enabled = false;
                m_pbUpdateServerCopy.Enabled = false;
            }
            else
            {
                UpdateIntegrationState();
                // The record is looked up first by application ID, then by document path, and
                // then, for workshared documents, by the central model path.
                lDoc = DS.DocStorage.Instance.GetDocumentByAppID(hAppID);

                if (null == lDoc)
                {
                    lDoc = DS.DocStorage.Instance.GetDocumentByAppPath(pDocument.PathName);

                    if (null == lDoc)
                    {
                        // for case if we lalve doc in cache with WSCentral path but not new local path, like after 410 error if server not have data for this file
                        lDoc = pDocument.IsWorkshared ? DS.DocStorage.Instance.GetDocumentByAppPath(Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(pDocument.GetWorksharingCentralModelPath())) : null;

                        // No record was found under any key, so all three document buttons are
                        // disabled.
                        if (null == lDoc)
                        {
                            // All disabled
                            m_pbDocProp.Enabled = false;
                            m_pbReloadXref.Enabled = false;
                            m_pbUpdateServerCopy.Enabled = false;
                            return;
                        }
                    }
                }

                // Set independently of the branches below, so it also applies to local, central
                // and detached records.
                m_pbReloadXref.Enabled = IsReloadLinksEnabled(lDoc);

                // Remote records enable properties and server update, but server update is turned
                // off again when the record is read-only or detached.
                if (lDoc.IsRemote)
                {
                    m_pbDocProp.Enabled = true;
                    m_pbUpdateServerCopy.Enabled = true;
                    if (lDoc.IsReadOnly || (lDoc.DocType == DS.DocType.Detached))
                    {
                        m_pbUpdateServerCopy.Enabled = false;
                    }
                }
                else
                {
                    // A non-remote Local record allows only properties; every other non-remote
                    // type disables both buttons.
                    if (lDoc.DocType == DS.DocType.Local)
                    {
                        m_pbDocProp.Enabled = true;
                        m_pbUpdateServerCopy.Enabled = false;
                    }
                    else
                    {
                        m_pbDocProp.Enabled = false;
                        m_pbUpdateServerCopy.Enabled = false;
                    }
                }
            }
        }

        /// <summary>
        /// Returns null without touching windowspanel when the tab is null, the title is empty or
        /// UIPanel fails. The panel is added to the tab only after the Revit wrapper exists. For a
        /// tab ID "PWRevitIntegr_ID" and a title "Tools", the source ID becomes
        /// "PWRevitIntegr_ID%Tools".
        /// </summary>
        public static Autodesk.Revit.UI.RibbonPanel CreatePanel(RibbonTab ribbonTab, string panelTitle, ref Autodesk.Windows.RibbonPanel windowspanel)
        {
            try
            {
                if (null == ribbonTab || string.IsNullOrEmpty(panelTitle)) return null;
                RibbonPanelSource psource = new RibbonPanelSource();
                Autodesk.Windows.RibbonPanel rbpanel = new Autodesk.Windows.RibbonPanel();
                rbpanel.Source = psource;
                Autodesk.Revit.UI.RibbonPanel panel = UIPanel(rbpanel, ribbonTab.Id);
                if (null == panel) return null;
                rbpanel.Source.Name = panelTitle;
                rbpanel.Source.Title = panelTitle;
                rbpanel.Source.Id = String.Format("{0}%{1}", ribbonTab.Id, panelTitle);
                windowspanel = rbpanel;
                ((System.Collections.ObjectModel.Collection<Autodesk.Windows.RibbonPanel>)ribbonTab.Panels).Add(rbpanel);
                return panel;
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }

            return null;
        }

        /// <summary>
        /// Looks up the non-public instance constructor of the Revit API RibbonPanel that takes an
        /// Autodesk.Windows panel and a parent ID, then invokes it. If the constructor is not
        /// found, ci is null; the resulting exception is logged and null is returned.
        /// </summary>
        public static Autodesk.Revit.UI.RibbonPanel UIPanel(Autodesk.Windows.RibbonPanel panel, string sParentID)
        {
            try
            {
                ConstructorInfo ci = typeof(Autodesk.Revit.UI.RibbonPanel).GetConstructor(BindingFlags.NonPublic | BindingFlags.Instance, null, new Type[]
                    {
                        typeof(Autodesk.Windows.RibbonPanel),
                        typeof(string)
                    }, null);

                return (Autodesk.Revit.UI.RibbonPanel)ci.Invoke(new object[] { panel, sParentID });
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }

            return null;
        }

        /// <summary>
        /// Whenever the tab's IsVisible becomes false, it is set back to true. The event raised by
        /// that assignment carries true, so the handler does not loop.
        /// </summary>
        public void PropertyChangedHandler(Object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            try
            {
                if ("IsVisible" == e.PropertyName)
                {
                    RibbonTab lTab = (RibbonTab)sender;

                    if (null != lTab)
                    {
                        if (false == lTab.IsVisible)
                        {
                            lTab.IsVisible = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }
        }


        /// <summary>
        /// The button is enabled only when GeneralDMSOFF is false and no documents are stored. It
        /// reads "disable" when integration is on and GeneralDMSOFF is false, and "enable"
        /// otherwise. For example, with integration on and 2 documents open, it shows the disable
        /// text, its tooltip adds the temporary-prohibition line, and the button is disabled.
        /// Always returns true.
        /// </summary>
        public static bool UpdateIntegrationState()
        {
            string sToolTip;
            string sButtonText;
            bool lEnabled = (DS.DocStorage.Instance.GeneralDMSOFF == false && DS.DocStorage.Instance.DocumentCount == 0);

            sButtonText = DS.LocalizedStrings.RibbonBtnEnableIntegration;
            sToolTip = DS.LocalizedStrings.RibbonBtnEnableIntegrationToolTip;

            if (DS.DocStorage.Instance.GeneralDMSOFF == false && DS.DocStorage.Instance.IntegrationEnabled == true)
            {
                sButtonText = DS.LocalizedStrings.RibbonBtnDisableIntegration;
                sToolTip = DS.LocalizedStrings.RibbonBtnDisableIntegrationToolTip;

                if (DS.DocStorage.Instance.DocumentCount != 0)
                {
                    sToolTip = sToolTip + "\n" + DS.LocalizedStrings.RibbonBtnDisableIntegrationTemporaryProhibitedToolTip;
                }
            }
            else if (DS.DocStorage.Instance.GeneralDMSOFF == true)
            {
                sToolTip = sToolTip + "\n" + DS.LocalizedStrings.RibbonBtnEnableIntegrationProhibitedToolTip;
            }

            m_pbIntegrationState.ItemText = sButtonText;
            m_pbIntegrationState.Enabled = lEnabled;

            m_pbIntegrationState.ToolTip = sToolTip;

            return true;
        }

        /// <summary>
        /// Returns true only for a non-null record of type Remote, Central, Local or Detached that
        /// has at least one server link; a count of zero gives false.
        /// </summary>
        public static bool IsReloadLinksEnabled(DS.DsDocument oDoc)
        {
            if (null == oDoc)
            {
                return false;
            }

            if (oDoc.DocType == DS.DocType.Remote
                || oDoc.DocType == DS.DocType.Central
                || oDoc.DocType == DS.DocType.Local
                || oDoc.DocType == DS.DocType.Detached
                )
            {
                if (oDoc.ServerLinksCount > 0)
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Delegate type used to queue UpdateRibbonState on the dispatcher.
        /// </summary>
        private delegate void UpdateRibbonStateDelegate();

        /// <summary>
        /// Queues the requery asynchronously on the plugin's main-thread dispatcher and returns
        /// before it runs.
        /// </summary>
        public static void ValidateRibbonState()
        {
            UpdateRibbonStateDelegate pDelegate = new UpdateRibbonStateDelegate(UpdateRibbonState);

            RevitPlugin.Instance.MainThreadDispatcher.BeginInvoke(pDelegate, null);
        }

        /// <summary>
        /// Same queuing as ValidateRibbonState, with an event-handler signature so that it can be
        /// subscribed to events.
        /// </summary>
        public static void ValidateRibbonStateHandler(Object pObj, EventArgs pArgs)
        {
            UpdateRibbonStateDelegate pDelegate = new UpdateRibbonStateDelegate(UpdateRibbonState);

            RevitPlugin.Instance.MainThreadDispatcher.BeginInvoke(pDelegate, null);
        }

        /// <summary>
        /// Writes the text to the shared integration-state button, whichever button is passed in.
        /// </summary>
        public static void SetToolTip(string sText, Autodesk.Revit.UI.PushButton pBtn)
        {
            m_pbIntegrationState.ToolTip = sText;
        }

        public static PushButton IntegrationStateBtn { get { return m_pbIntegrationState; } }

        /// <summary>
        /// Resolves a pack URI to a resource stream and builds a GDI+ bitmap from it. It returns
        /// null when the resource is missing or an exception is logged.
        /// </summary>
        public static System.Drawing.Bitmap GetBitmapFromResources(string sImageSourcePath)
        {
            System.Windows.Resources.StreamResourceInfo info = null;
            System.Drawing.Bitmap lBmp = null;

            try
            {
                info = System.Windows.Application.GetResourceStream(new Uri(sImageSourcePath));

                if (null != info)
                {
                    lBmp = new System.Drawing.Bitmap(info.Stream);
                }
            }
            catch (System.Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }
            return lBmp;
        }

        /// <summary>
        /// Checks first that the resource stream exists, then builds the WPF image from the same
        /// URI. When it returns null, the button is simply left without that image.
        /// </summary>
        private static BitmapImage GetBitmapImageFromResources(string sImageSourcePath)
        {
            BitmapImage bmpImg = null;
            try
            {
                Uri uriSource = new Uri(sImageSourcePath);

                StreamResourceInfo info = System.Windows.Application.GetResourceStream(uriSource);
                if (null != info)
                {
                    bmpImg = new BitmapImage(uriSource);
                }
            }
            catch (System.Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }
            return bmpImg;
        }

        /// <summary>
        /// Linear search by the localized tab title; the first match wins, and null is returned
        /// when no tab matches.
        /// </summary>
        private RibbonTab GetBentleyTab()
        {
            RibbonTab lBentleyTab = null;

            RibbonTabCollection lTabCol = UIFramework.RevitRibbonControl.RibbonControl.Tabs;

            for (int i = 0; i < lTabCol.Count; i++)
            {
                RibbonTab lTab = lTabCol[i];
                if (lTab.Title == DS.LocalizedStrings.RibbonTabName)
                {
                    lBentleyTab = lTab;
                    break;
                }
            }

            return lBentleyTab;
        }

        /// <summary>
        /// Asks WPF's CommandManager to raise RequerySuggested, so that command sources re-evaluate
        /// CanExecute; the two validate methods above call this through the main-thread dispatcher.
        /// </summary>
        private static void UpdateRibbonState()
        {
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }

        #endregion
    }
}
