/*
 * Builds the plugin's Revit ribbon tab and panel, keeps the buttons' enabled states current, and
 * loads their icons from the assembly's pack resources. InitializeItems reuses a tab with the
 * expected title or creates one, then creates a panel through Revit's non-public panel
 * constructor. It adds the push buttons, attaches a shared RevitCustomCMDHandler and assigns key
 * tips. ValidateItems and the static UpdateIntegrationState later dereference the button fields
 * stored by InitializeItems, so InitializeItems must run first. ValidateRibbonState posts a WPF
 * command re-query to the main thread so the handlers' CanExecute is asked again, and a
 * PropertyChanged subscription on the tab keeps it visible.
 */
using System;
using System.Reflection;
using System.IO;
using Autodesk.Windows; //Autodesk.Windows.RibbonTab
using Autodesk.Revit.UI; //Autodesk.Revit.UI.UIControlledApplication
using Autodesk.Revit.ApplicationServices; //Autodesk.Revit.ApplicationServices.Application
using Autodesk.Revit.DB;

using System.Runtime.InteropServices;
using System.Windows.Media.Imaging;
using System.Drawing;
using System.ComponentModel;
using ProjectPlugin.Utils;
using DS;

namespace PWRevitIntegr
{
    public class RevitUI
    {
        public RevitUI()
        {
            m_rbTab = null;
            m_pbDocProp = null;
            m_pbReloadXref = null;
            m_pbUpdateServerCopy = null;
            m_bIsCurrentDocFamily = false;
            m_bIslastDocIsFamily = false;
            m_bIsRibbonProcessedForFamily = false;
            // Stored in a field so Destroy can unsubscribe the same delegate instance it was
            // subscribed with.
            m_pPropertyChangedDelegate = new PropertyChangedEventHandler(PropertyChangedHandler);
            m_pbIntegrationState = null;
        }

        public void InitializeItems(UIControlledApplication pApplication)
        {
            string attachedAssemblyLocation;
            var assembly = Assembly.GetExecutingAssembly();
            attachedAssemblyLocation = assembly.Location;
            string sIcoPath = string.Format("pack://application:,,,/{0};component/", Path.GetFileNameWithoutExtension(attachedAssemblyLocation));
           


            // Reuses an existing tab whose title equals RibbonTabName, so several loaders can
            // share one tab; otherwise a new tab is created and added to Revit's ribbon control.
            Autodesk.Windows.RibbonTab rTab = GetBentleyTab();

            if (null == rTab)
            {
                rTab = new Autodesk.Windows.RibbonTab();
                rTab.Id = "PWRevitIntegr_ID";
                rTab.Title = DS.LocalizedStrings.RibbonTabName;
                rTab.KeyTip = Constants.BentleyRibKeyTip;
                UIFramework.RevitRibbonControl.RibbonControl.Tabs.Add(rTab);
            }

            Autodesk.Windows.RibbonPanel rPanelW = null;
            // Returns the Revit API panel used for AddItem, and through the ref argument the
            // underlying Windows ribbon panel whose items are walked below.
            Autodesk.Revit.UI.RibbonPanel rPanel = CreatePanel(rTab, DS.LocalizedStrings.RibbonPanelName, ref rPanelW);

            if (null != rPanel)
            {
                // Items from IntegrationServices are added before this method's own buttons.
                ProjectPlugin.Utils.IntegrationServices.AddRibbonItems(rTab, rPanel);

                // The item count before the own buttons are added; the handler loop below starts
                // at this index so earlier items keep their handlers.
                int iCount = 0;
                if (null != rPanelW)
                {
                    iCount = rPanelW.Source.Items.Count;
                }
                

                // Revit creates this class by name to decide button availability; every button
                // except Reload Links gets it before being added.
                string availabilityClassName = "PWRevitIntegr.CustomCommandsEnabler";

                // Button name and text are both the localized caption; CanExecute and the key-tip
                // loop identify buttons by this text, so the captions must stay distinct.
                PushButtonData pbOpenLocal7zipProject = new PushButtonData(DS.LocalizedStrings.RibbonBtnOpenLocalProject,
                                                                           DS.LocalizedStrings.RibbonBtnOpenLocalProject,
                                                                           attachedAssemblyLocation,
                                                                           "PWRevitIntegr.OpenLocalProject");
                pbOpenLocal7zipProject.AvailabilityClassName = availabilityClassName;
                pbOpenLocal7zipProject.ToolTip = DS.LocalizedStrings.RibbonBtnOpenLocalProjectToolTip;
                pbOpenLocal7zipProject.Image = GetBitmapImageFromResources(sIcoPath + Constants.OpenLocalProjectImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbOpenLocal7zipProject.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.OpenLocalProjectImage + Constants.PNGExtension);

                rPanel.AddItem(pbOpenLocal7zipProject);

                PushButtonData pbReloadXref = new PushButtonData(DS.LocalizedStrings.RibbonBtnReloadXref, DS.LocalizedStrings.RibbonBtnReloadXref, attachedAssemblyLocation, "PWRevitIntegr.ReloadXref");     
                pbReloadXref.ToolTip = DS.LocalizedStrings.RibbonBtnReloadXrefToolTip;
                pbReloadXref.Image = GetBitmapImageFromResources(sIcoPath + Constants.ReloadLinkImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbReloadXref.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.ReloadLinkImage + Constants.PNGExtension);
                pbReloadXref.AvailabilityClassName = availabilityClassName;
                
                // The returned PushButton objects are kept so ValidateItems can toggle them per
                // document.
                m_pbReloadXref = rPanel.AddItem(pbReloadXref) as PushButton;

                PushButtonData pbUpdateServerCopy = new PushButtonData(DS.LocalizedStrings.RibbonBtnUpdateServerCopy, DS.LocalizedStrings.RibbonBtnUpdateServerCopy, attachedAssemblyLocation, "PWRevitIntegr.UpdateServerCopy");
                pbUpdateServerCopy.ToolTip = DS.LocalizedStrings.RibbonBtnUpdateServerCopyToolTip;
                pbUpdateServerCopy.Image = GetBitmapImageFromResources(sIcoPath + Constants.UpdateServerCopyImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbUpdateServerCopy.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.UpdateServerCopyImage + Constants.PNGExtension);
                pbUpdateServerCopy.AvailabilityClassName = availabilityClassName;

                m_pbUpdateServerCopy = rPanel.AddItem(pbUpdateServerCopy) as PushButton;

                PushButtonData pbDocProp = new PushButtonData(DS.LocalizedStrings.RibbonBtnDocProp, DS.LocalizedStrings.RibbonBtnDocProp, attachedAssemblyLocation, "PWRevitIntegr.DocProperties");
                pbDocProp.ToolTip = DS.LocalizedStrings.RibbonBtnDocPropToolTip;
                pbDocProp.Image = GetBitmapImageFromResources(sIcoPath + Constants.DocPropImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbDocProp.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.DocPropImage + Constants.PNGExtension);
                pbDocProp.AvailabilityClassName = availabilityClassName;

                m_pbDocProp = rPanel.AddItem(pbDocProp) as PushButton;
                rPanel.AddSeparator();

                // Created with the Enable caption; UpdateIntegrationState, called right after,
                // sets the real caption, tooltip and enabled state.
                PushButtonData pbIntegrationState = new PushButtonData(DS.LocalizedStrings.RibbonBtnEnableIntegration, DS.LocalizedStrings.RibbonBtnEnableIntegration, attachedAssemblyLocation, "PWRevitIntegr.SwitchDMSOFF");
                pbIntegrationState.ToolTip = DS.LocalizedStrings.RibbonBtnEnableIntegrationToolTip;
                pbIntegrationState.Image = GetBitmapImageFromResources(sIcoPath + Constants.SwitchIntegrationImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbIntegrationState.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.SwitchIntegrationImage + Constants.PNGExtension);
                pbIntegrationState.AvailabilityClassName = availabilityClassName;

                m_pbIntegrationState = rPanel.AddItem(pbIntegrationState) as PushButton;

                // Must come after m_pbIntegrationState is assigned, because UpdateIntegrationState
                // writes to that button.
                UpdateIntegrationState();

                PushButtonData pbOptions = new PushButtonData(DS.LocalizedStrings.RibbonBtnOpt, DS.LocalizedStrings.RibbonBtnOpt, attachedAssemblyLocation, "PWRevitIntegr.Options");
                pbOptions.ToolTip = DS.LocalizedStrings.RibbonBtnOptToolTip;
                pbOptions.Image = GetBitmapImageFromResources(sIcoPath + Constants.OptionsImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbOptions.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.OptionsImage + Constants.PNGExtension);
                pbOptions.AvailabilityClassName = availabilityClassName;

                rPanel.AddItem(pbOptions);

                PushButtonData pbHelp = new PushButtonData(DS.LocalizedStrings.RibbonBtnHelp, DS.LocalizedStrings.RibbonBtnHelp, attachedAssemblyLocation, "PWRevitIntegr.Help");
                pbHelp.ToolTip = DS.LocalizedStrings.RibbonBtnHelpToolTip;
                pbHelp.Image = GetBitmapImageFromResources(sIcoPath + Constants.HelpImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbHelp.LargeImage = GetBitmapImageFromResources(sIcoPath + Constants.HelpImage + Constants.PNGExtension);
                pbHelp.AvailabilityClassName = availabilityClassName;

                rPanel.AddItem(pbHelp);

                // Subscribes the handler that turns the tab visible again whenever it is hidden.
                rTab.PropertyChanged += m_pPropertyChangedDelegate;

                // One handler instance is shared by every button attached in the loop below.
                m_Handler = new RevitCustomCMDHandler();

                if (null != rPanelW)
                {
                    // Visits only the items added after iCount. The exact type comparison skips
                    // items whose runtime type is a subclass of RibbonButton.
                    for (int i = iCount; i < rPanelW.Source.Items.Count; i++)
                    {
                        if (rPanelW.Source.Items[i].GetType() == typeof(Autodesk.Windows.RibbonButton))
                        {
                            ((Autodesk.Windows.RibbonButton)rPanelW.Source.Items[i]).CommandHandler = m_Handler;
                        }
                    }
                }

                m_rbTab = rTab;

                Autodesk.Windows.RibbonItem rbItem;

                // Key tips are set only in the first panel titled RibbonPanelName; the break stops
                // after it, even if the tab holds another panel with that title.
                foreach (Autodesk.Windows.RibbonPanel rPan in rTab.Panels)
                {
                    if (rPan.Source.Title == DS.LocalizedStrings.RibbonPanelName)
                    {
                        for (int i = 0; i < rPan.Source.Items.Count; i++)
                        {
                            rbItem = rPan.Source.Items[i];
                            if (rbItem.Text == DS.LocalizedStrings.RibbonBtnReloadXref)
                            {
                                rbItem.KeyTip = Constants.ReloadLinkKeyTip;
                            }
                            else if (rbItem.Text == DS.LocalizedStrings.RibbonBtnDocProp)
                            {
                                rbItem.KeyTip = Constants.DocPropKeyTip;
                            }
                            else if (rbItem.Text == DS.LocalizedStrings.RibbonBtnOpt)
                            {
                                rbItem.KeyTip = Constants.OptionsKeyTip;
                            }
                            else if (rbItem.Text == DS.LocalizedStrings.RibbonBtnUpdateServerCopy)
                            {
                                rbItem.KeyTip = Constants.UpdateServerCopyKeyTip;
                            }
                            else if (rbItem.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject)
                            {
                                rbItem.KeyTip = Constants.OpenLocalProjectKeyTip;
                            }
                            else if (rbItem.Text == DS.LocalizedStrings.RibbonBtnEnableIntegration ||
                                     rbItem.Text == DS.LocalizedStrings.RibbonBtnDisableIntegration)
                            {
                                rbItem.KeyTip = Constants.IntegrationStateKeyTip;
                            }
                            else if (rbItem.Text == DS.LocalizedStrings.RibbonBtnHelp)
                            {
                                rbItem.KeyTip = Constants.HelpKeyTip;
                            }
                        }

                        break;
                    }
                }
            }
        }

        public void Destroy()
        {
            // Removes the subscription made in InitializeItems.
            m_rbTab.PropertyChanged -= m_pPropertyChangedDelegate;
        }

        public void ValidateItems(Autodesk.Revit.DB.Document pDocument) 
        {
            // A zero id means the document has no id from Utils.GetDocumentID, so the three
            // document buttons are disabled and the integration button is left unchanged.
            IntPtr DocID = Utils.GetDocumentID(pDocument);

            if (IntPtr.Zero == DocID)
            {
                m_pbDocProp.Enabled = false;
                m_pbReloadXref.Enabled = false;
                m_pbUpdateServerCopy.Enabled = false;
                return;
            }

            UpdateIntegrationState();

            DsDocument doc = DocStorage.Instance.GetDocumentByAppID(DocID);

            // Lookup falls back from the application id to the file path, and for workshared
            // models to the user-visible path of the central model. If all three fail, the
            // document buttons are disabled.
            if (null == doc)
            {
                doc = DocStorage.Instance.GetDocumentByAppPath(pDocument.PathName);
                if (null == doc)
                {
                    doc = pDocument.IsWorkshared ? DocStorage.Instance.GetDocumentByAppPath(ModelPathUtils.ConvertModelPathToUserVisiblePath(pDocument.GetWorksharingCentralModelPath())) : null;
                    if (null == doc)
                    {
                        m_pbDocProp.Enabled = false;
                        m_pbReloadXref.Enabled = false;
                        m_pbUpdateServerCopy.Enabled = false;
                        return;
                    }
                }
            }

            // Reload Links follows IsReloadLinksEnabled independently of the remote/local branches
            // below.
            m_pbReloadXref.Enabled = IsReloadLinksEnabled(doc);

            // Remote documents: properties always allowed; updating the server copy is then
            // switched off again for read-only or transient documents.
            if (true == doc.IsRemote)
            {
                m_pbDocProp.Enabled = true;
                m_pbUpdateServerCopy.Enabled = true;
                if (true == doc.IsReadOnly || 
                    doc.DocType == DS.DocType.dsdtTransient)
                {
                    m_pbUpdateServerCopy.Enabled = false;
                }               
            }
            else if (doc.DocType == DS.DocType.dsdtLocalForProps)
            {
                m_pbDocProp.Enabled = true;
                m_pbUpdateServerCopy.Enabled = false;
            }
            else
            {
                m_pbDocProp.Enabled = false;
                m_pbUpdateServerCopy.Enabled = false;
            }

            return;
        }        

        /// <summary>
        /// Returns null when the tab is null, the title is empty, the Revit panel cannot be built,
        /// or an exception is logged. The Windows panel joins the tab only after the Revit wrapper
        /// exists, so a failure leaves the tab unchanged. For tab id PWRevitIntegr_ID and title T
        /// the panel id is PWRevitIntegr_ID%T.
        /// </summary>
        public static Autodesk.Revit.UI.RibbonPanel CreatePanel(Autodesk.Windows.RibbonTab ribbonTab, string panelTitle, ref Autodesk.Windows.RibbonPanel windowspanel)
        {
            try
            {
                if (null == ribbonTab)
                {
                    return null;
                }

                if (string.IsNullOrEmpty(panelTitle))
                {
                    return null;
                }

                Autodesk.Windows.RibbonPanelSource rPanSource = new Autodesk.Windows.RibbonPanelSource();
                Autodesk.Windows.RibbonPanel rPanel = new Autodesk.Windows.RibbonPanel();
                rPanel.Source = rPanSource;
                Autodesk.Revit.UI.RibbonPanel uiRPanel = UIPanel(rPanel, ribbonTab.Id);

                if (null == uiRPanel)
                {
                    return null;
                }

                rPanel.Source.Name = panelTitle;
                rPanel.Source.Title = panelTitle;
                rPanel.Source.Id = string.Format("{0}%{1}", ribbonTab.Id, panelTitle);
                windowspanel = rPanel;

                ribbonTab.Panels.Add(rPanel);

                return uiRPanel;
            }
            catch(Exception err)
            {
                Logger.WriteError(err.Message);
            }

            return null;
        }

        /// <summary>
        /// Builds a Revit API RibbonPanel around an existing Windows ribbon panel by reflection on
        /// the non-public constructor taking (Autodesk.Windows.RibbonPanel, string). Any failure,
        /// including a missing constructor, is logged inside the try and null is returned.
        /// </summary>
        public static Autodesk.Revit.UI.RibbonPanel UIPanel(Autodesk.Windows.RibbonPanel panel, string sParentID)
        {
            try
            {
                var constructRibbonPanel = typeof(Autodesk.Revit.UI.RibbonPanel).GetConstructor(BindingFlags.Instance | BindingFlags.NonPublic, null, new Type[] { typeof(Autodesk.Windows.RibbonPanel), typeof(string) }, null);

                var ribbonPanel = (Autodesk.Revit.UI.RibbonPanel)constructRibbonPanel.Invoke(new object[] { panel, sParentID });

                return ribbonPanel;
            }
            catch(Exception err)
            {
                Logger.WriteError(err.Message); //UIPanel: exception happened  
            }

            return null;
        }


        /// <summary>
        /// Reverts any change of the tab's IsVisible to false, so the tab cannot stay hidden. A
        /// sender that is not a RibbonTab makes the cast throw, and the exception is logged.
        /// </summary>
        public void PropertyChangedHandler(object sender, PropertyChangedEventArgs e) 
        {
            try
            {
                if (e.PropertyName == "IsVisible")
                {
                    Autodesk.Windows.RibbonTab testSender = (Autodesk.Windows.RibbonTab)sender;
                    if (testSender != null && !testSender.IsVisible)
                    {
                        testSender.IsVisible = true;
                    }
                }
            }
            catch(Exception err)
            {
                Logger.WriteError(err.Message);
            }
        }

        /// <summary>
        /// Enabled only when no documents are tracked and GeneralDMSOFF is false. The caption reads
        /// Disable only when integration is on and not generally switched off. Example:
        /// IntegrationEnabled true, GeneralDMSOFF false, DocumentCount 2 gives the Disable caption,
        /// the temporary-prohibition note in the tooltip, and a disabled button. Always returns
        /// true.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool UpdateIntegrationState()
        {
            string sName;
            string sTooltip;
            bool bIsEnable;

            if (0 == DS.DocStorage.Instance.DocumentCount && false == DS.DocStorage.Instance.GeneralDMSOFF)
            {
                bIsEnable = true;
            }
            else
            {
                bIsEnable = false;
            }            

            sName = DS.LocalizedStrings.RibbonBtnEnableIntegration;
            sTooltip = DS.LocalizedStrings.RibbonBtnEnableIntegrationToolTip;

            if (false == DS.DocStorage.Instance.GeneralDMSOFF  && true == DS.DocStorage.Instance.IntegrationEnabled)
            {
                sName = DS.LocalizedStrings.RibbonBtnDisableIntegration;
                sTooltip = DS.LocalizedStrings.RibbonBtnDisableIntegrationToolTip;

                // With documents open, switching is blocked and the tooltip explains the temporary
                // prohibition.
                if (0 != DS.DocStorage.Instance.DocumentCount)
                {
                    sTooltip += "\n" +
                                    DS.LocalizedStrings.RibbonBtnDisableIntegrationTemporaryProhibitedToolTip;
                }
            }
            else if (DS.DocStorage.Instance.GeneralDMSOFF)
            {
                sTooltip += "\n" +
                            DS.LocalizedStrings.RibbonBtnEnableIntegrationProhibitedToolTip;
            }

            m_pbIntegrationState.ItemText = sName;
            m_pbIntegrationState.Enabled = bIsEnable;

            PushButton rSwitchPBtn = m_pbIntegrationState;

            rSwitchPBtn.ToolTip = sTooltip;

            return true;
        }

        /// <summary>
        /// True for transient, single, server-copy and local-for-properties documents that have at
        /// least one server link. Every other case, including a null document, falls back to
        /// IntegrationServices.CanReloadLinks.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool IsReloadLinksEnabled(DsDocument oDoc)
        {
            if (null != oDoc)
            {
                if ((DS.DocType.dsdtTransient == oDoc.DocType || DS.DocType.dsdtSingle == oDoc.DocType || DS.DocType.dsdtServerCopy == oDoc.DocType || DS.DocType.dsdtLocalForProps == oDoc.DocType)
                     && oDoc.ServerLinksCount > 0)
                {
                    return true;
                }
            }

            return IntegrationServices.CanReloadLinks;
        }



        /// <summary>
        /// Exposes the toggle button stored by the last InitializeItems call; null before that.
        /// </summary>
        public static PushButton IntegrationStateBtn
        {
            get
            {
                return m_pbIntegrationState;
            }
        }

        /// <summary>
        /// Returns the first ribbon tab whose title equals RibbonTabName, or null when none
        /// matches.
        /// </summary>
        private Autodesk.Windows.RibbonTab GetBentleyTab()
        {
            var rTabs = UIFramework.RevitRibbonControl.RibbonControl.Tabs;

            for (int i = 0; i < rTabs.Count; i++)
            {
                Autodesk.Windows.RibbonTab rTab = rTabs[i];

                if (rTab.Title == DS.LocalizedStrings.RibbonTabName)
                {
                    return rTab;
                }
            }

            return null;
        }

        /// <summary>
        /// Makes WPF raise RequerySuggested, so command sources query CanExecute again.
        /// </summary>
        private static void UpdateRibbonState()
        {
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }

        private delegate void UpdateRibbonStateDelegate();

        /// <summary>
        /// Posts the re-query asynchronously to the plugin's main-thread dispatcher, so it can be
        /// requested from any thread without blocking.
        /// </summary>
        public static void ValidateRibbonState()
        {
            UpdateRibbonStateDelegate pRibDel = new UpdateRibbonStateDelegate(UpdateRibbonState);
            RevitPlugin.Instance.MainThreadDispatcher.BeginInvoke(pRibDel);
        }

        /// <summary>
        /// EventHandler-shaped wrapper so ValidateRibbonState can be subscribed to events directly.
        /// </summary>
        public static void ValidateRibbonStateHandler(object pObj, EventArgs pArgs)
        {
            ValidateRibbonState();
        }


        /// <summary>
        /// Writes sText to the tooltip of the integration-state button.
        /// </summary>
        public static void SetToolTip(string sText, PushButton pBtn)
        {
            m_pbIntegrationState.ToolTip = sText;
        }

        /// <summary>
        /// Loads a pack-resource image as a GDI+ Bitmap; returns null when no resource stream is
        /// found or loading throws, with the error logged.
        /// </summary>
        public static Bitmap GetBitmapFromResources(string sImageSourcePath)
        {
            Bitmap pBitmap = null;

            try
            {
                System.Windows.Resources.StreamResourceInfo sri = System.Windows.Application.GetResourceStream(new Uri(sImageSourcePath));
                if (null != sri)
                {
                    pBitmap = new Bitmap(sri.Stream);
                }
            }
            catch (Exception err)
            {
                Logger.WriteError(err.Message);
            }

            return pBitmap;
        }

        /// <summary>
        /// Checks that the resource stream exists before creating the BitmapImage from the same
        /// URI. On a missing resource or an error it returns null, and the button is shown without
        /// that image.
        /// </summary>
        private static BitmapImage GetBitmapImageFromResources(string sImageSourcePath)
        {
            Uri sImageUri;
            BitmapImage pBitmap = null;

            try
            {
                sImageUri = new Uri(sImageSourcePath);
                System.Windows.Resources.StreamResourceInfo sri = System.Windows.Application.GetResourceStream(sImageUri);
                if (null != sri)
                {
                    pBitmap = new BitmapImage(sImageUri);
                }
            }
            catch (Exception err)
            {
                Logger.WriteError(err.Message);
            }

            return pBitmap;
        }

        private Autodesk.Windows.RibbonTab m_rbTab;
        private PushButton m_pbDocProp;
        private PushButton m_pbReloadXref;
        private PushButton m_pbUpdateServerCopy;
        /// <summary>
        /// Static so the static UpdateIntegrationState and SetToolTip can reach it; each
        /// InitializeItems call overwrites it.
        /// </summary>
        private static PushButton m_pbIntegrationState;
        private bool m_bIsCurrentDocFamily;
        private bool m_bIslastDocIsFamily;
        private bool m_bIsRibbonProcessedForFamily;
        /// <summary>
        /// Shared command handler created in InitializeItems and attached to the newly added
        /// Windows ribbon buttons.
        /// </summary>
        private RevitCustomCMDHandler m_Handler = null;
        PropertyChangedEventHandler m_pPropertyChangedDelegate;
    }
}
