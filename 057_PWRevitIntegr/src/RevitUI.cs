/*
 * Builds a custom Revit ribbon tab and panel of document-management push buttons, and keeps their
 * enabled state, text and tooltips in step with the shared document storage. InitializeItems finds
 * or creates the tab and creates the panel through CreatePanel and UIPanel, which call a
 * non-public Revit API constructor by reflection. It then adds the buttons, attaches a command
 * handler and key tips, and subscribes to tab property changes so the tab stays visible.
 * ValidateItems takes the active document and switches the per-document buttons, while
 * UpdateIntegrationState rewrites the integration toggle from global storage state. The static
 * button field and the per-instance button fields are only set by InitializeItems, so the other
 * methods need it to have run first.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using UIFramework;
using ProjectPlugin.Utils;
using Autodesk.Revit.DB;
using Autodesk.Revit.ApplicationServices;
using System.ComponentModel;

namespace PWRevitIntegr
{
    /// <summary>
    /// One instance owns the tab subscription and the per-document buttons; the integration-state
    /// button is static and so shared by every instance.
    /// </summary>
    public class RevitUI
    {
        public RevitUI()
        {
            // The handler is created once and kept so that InitializeItems subscribes and Destroy
            // unsubscribes the same delegate instance.
            m_pPropertyChangedDelegate = new System.ComponentModel.PropertyChangedEventHandler(PropertyChangedHandler);
            // Resetting the shared static button means UpdateIntegrationState, SetToolTip and
            // IntegrationStateBtn have no button until InitializeItems assigns one again.
            m_pbIntegrationState = null;
        }

        //-------------------------------------------------------------
        //              Private methods
        //-------------------------------------------------------------
        private Autodesk.Windows.RibbonTab GetBentleyTab()
        {
            // Linear scan of the ribbon tabs comparing each title with the localized tab name; the
            // first match wins and null means none, so an existing tab with that title is reused
            // instead of duplicated.
            Autodesk.Windows.RibbonTab bentleyTab = null;
            RibbonTabCollection tabs = RevitRibbonControl.RibbonControl.Tabs;
            for (int i = 0; i < tabs.Count; i++)
            {
                Autodesk.Windows.RibbonTab tab = tabs[i];
                if (tab.Title == DS.LocalizedStrings.RibbonTabName)
                {
                    bentleyTab = tab;
                    break;
                }
            }
            return bentleyTab;

        }
        //-------------------------------------------------------------
        //              Public methods
        //-------------------------------------------------------------
        public void InitializeItems(UIControlledApplication pApplication)
        {
            // The assembly location serves two purposes: it is the assembly each PushButtonData
            // loads its command class from, and its file name builds the image resource URI.
            string assembly = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string ImagePath = String.Format("pack://application:,,,/{0};component/", Path.GetFileNameWithoutExtension(assembly));

            Autodesk.Windows.RibbonTab tab = this.GetBentleyTab();
            // A tab is only created when the lookup fails; its fixed Id later becomes the prefix
            // of the panel Id in CreatePanel.
            if (tab == null)
            {
                tab = new Autodesk.Windows.RibbonTab();
                tab.Id = "PWRevitIntegr_ID";
                tab.Title = DS.LocalizedStrings.RibbonTabName;
                tab.KeyTip = Constants.BentleyRibKeyTip;
                UIFramework.RevitRibbonControl.RibbonControl.Tabs.Add(tab);
            }

            // Receives the Windows-level panel through the ref argument and stays null if
            // CreatePanel fails.
            Autodesk.Windows.RibbonPanel ribbonPanel = null;
            Autodesk.Revit.UI.RibbonPanel revitMainPanel = CreatePanel(tab, DS.LocalizedStrings.RibbonPanelName, ref ribbonPanel);
            // Everything below runs only when the panel was created; otherwise no buttons exist
            // and m_rbTab stays null.
            if (revitMainPanel != null)
            {
                // Items added here come before this class's own buttons, so the count taken next
                // marks where those buttons begin.
                IntegrationServices.AddRibbonItems(tab, revitMainPanel);

                // Add command buttons

                int startIndex = 0;

                if (ribbonPanel != null)
                {
                    // Remembering the current item count lets the handler loop below touch only
                    // the buttons added in this method.
                    startIndex = ribbonPanel.Source.Items.Count;
                }

                // Every button shares this availability class, given as a full type name for Revit
                // to instantiate.
                string sAvailabilityClassName = typeof(CustomCommandsEnabler).FullName;

                // Internal name and label are both the localized string, and the command class is
                // named by its full type name inside the assembly.
                Autodesk.Revit.UI.PushButtonData pbOpenLocalProject = new PushButtonData(DS.LocalizedStrings.RibbonBtnOpenLocalProject, DS.LocalizedStrings.RibbonBtnOpenLocalProject, assembly, typeof(PWRevitIntegr.OpenLocalProject).FullName);
                pbOpenLocalProject.AvailabilityClassName = sAvailabilityClassName;
                pbOpenLocalProject.ToolTip = DS.LocalizedStrings.RibbonBtnOpenLocalProjectToolTip;
                // Small and large images differ only by the suffix; a missing resource yields null
                // and leaves the button without an image.
                pbOpenLocalProject.Image = GetBitmapImageFromResources(ImagePath + Constants.OpenLocalProjectImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbOpenLocalProject.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.OpenLocalProjectImage + Constants.PNGExtension);
                revitMainPanel.AddItem(pbOpenLocalProject);

                Autodesk.Revit.UI.PushButtonData pbReloadXref = new Autodesk.Revit.UI.PushButtonData(DS.LocalizedStrings.RibbonBtnReloadXref, DS.LocalizedStrings.RibbonBtnReloadXref, assembly, typeof(PWRevitIntegr.ReloadXref).FullName);
                pbReloadXref.ToolTip = DS.LocalizedStrings.RibbonBtnReloadXrefToolTip;
                pbReloadXref.Image = GetBitmapImageFromResources(ImagePath + Constants.ReloadLinkImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbReloadXref.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.ReloadLinkImage + Constants.PNGExtension);
                pbReloadXref.AvailabilityClassName = sAvailabilityClassName;
                // AddItem returns a general ribbon item, so it is cast to PushButton and kept for
                // ValidateItems to enable or disable.
                m_pbReloadXref = (Autodesk.Revit.UI.PushButton)revitMainPanel.AddItem(pbReloadXref);

                Autodesk.Revit.UI.PushButtonData pbUpdateServerCopy = new Autodesk.Revit.UI.PushButtonData(DS.LocalizedStrings.RibbonBtnUpdateServerCopy, DS.LocalizedStrings.RibbonBtnUpdateServerCopy, assembly, typeof(PWRevitIntegr.UpdateServerCopy).FullName);
                pbUpdateServerCopy.ToolTip = DS.LocalizedStrings.RibbonBtnUpdateServerCopyToolTip;
                pbUpdateServerCopy.Image = GetBitmapImageFromResources(ImagePath + Constants.UpdateServerCopyImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbUpdateServerCopy.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.UpdateServerCopyImage + Constants.PNGExtension);
                pbUpdateServerCopy.AvailabilityClassName = sAvailabilityClassName;
                m_pbUpdateServerCopy = (PushButton)revitMainPanel.AddItem(pbUpdateServerCopy);

                Autodesk.Revit.UI.PushButtonData pbDocProp = new Autodesk.Revit.UI.PushButtonData(DS.LocalizedStrings.RibbonBtnDocProp, DS.LocalizedStrings.RibbonBtnDocProp, assembly, typeof(PWRevitIntegr.DocProperties).FullName);
                pbDocProp.ToolTip = DS.LocalizedStrings.RibbonBtnDocPropToolTip;
                pbDocProp.Image = GetBitmapImageFromResources(ImagePath + Constants.DocPropImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbDocProp.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.DocPropImage + Constants.PNGExtension);
                pbDocProp.AvailabilityClassName = sAvailabilityClassName;
                m_pbDocProp = (PushButton)revitMainPanel.AddItem(pbDocProp);
                // The separator splits the document commands from the general ones that follow.
                revitMainPanel.AddSeparator();

                //----------------- Other commands -------------
                Autodesk.Revit.UI.PushButtonData pbIntegrationState = new Autodesk.Revit.UI.PushButtonData(DS.LocalizedStrings.RibbonBtnEnableIntegration, DS.LocalizedStrings.RibbonBtnEnableIntegration, assembly, typeof(PWRevitIntegr.SwitchDMSOFF).FullName);
                // The button starts with the enable text; UpdateIntegrationState below replaces
                // text, tooltip and enabled state from the storage.
                pbIntegrationState.ToolTip = DS.LocalizedStrings.RibbonBtnEnableIntegrationToolTip;
                pbIntegrationState.Image = GetBitmapImageFromResources(ImagePath + Constants.SwitchIntegrationImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbIntegrationState.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.SwitchIntegrationImage + Constants.PNGExtension);
                pbIntegrationState.AvailabilityClassName = sAvailabilityClassName;
                // Must be stored before the next call, because UpdateIntegrationState reads this
                // static field.
                m_pbIntegrationState = (PushButton)revitMainPanel.AddItem(pbIntegrationState);
                UpdateIntegrationState();

                Autodesk.Revit.UI.PushButtonData pbOptions = new Autodesk.Revit.UI.PushButtonData(DS.LocalizedStrings.RibbonBtnOpt, DS.LocalizedStrings.RibbonBtnOpt, assembly, typeof(PWRevitIntegr.Options).FullName);
                pbOptions.ToolTip = DS.LocalizedStrings.RibbonBtnOptToolTip;
                pbOptions.Image = GetBitmapImageFromResources(ImagePath + Constants.OptionsImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbOptions.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.OptionsImage + Constants.PNGExtension);
                pbOptions.AvailabilityClassName = sAvailabilityClassName;
                revitMainPanel.AddItem(pbOptions);

                Autodesk.Revit.UI.PushButtonData pbHelp = new Autodesk.Revit.UI.PushButtonData(DS.LocalizedStrings.RibbonBtnHelp, DS.LocalizedStrings.RibbonBtnHelp, assembly, typeof(PWRevitIntegr.Help).FullName);
                pbHelp.ToolTip = DS.LocalizedStrings.RibbonBtnHelpToolTip;
                pbHelp.Image = GetBitmapImageFromResources(ImagePath + Constants.HelpImage + Constants.SmallImageNameSuffix + Constants.PNGExtension);
                pbHelp.LargeImage = GetBitmapImageFromResources(ImagePath + Constants.HelpImage + Constants.PNGExtension);
                pbHelp.AvailabilityClassName = sAvailabilityClassName;
                revitMainPanel.AddItem(pbHelp);

                // Keep our ribbon tab visible
                tab.PropertyChanged += m_pPropertyChangedDelegate;

                // This command handler will make sure our commands will not be disabled
                m_Handler = new RevitCustomCMDHandler();

                // Our custom commands are the ones added after the existing ribbon entries
                if (null != ribbonPanel)
                    for (int i = startIndex; i < ribbonPanel.Source.Items.Count; i++)
                    {
                        // Exact type comparison, so items whose type derives from RibbonButton are
                        // skipped; matching items get the shared command handler.
                        if (ribbonPanel.Source.Items[i].GetType() == typeof(Autodesk.Windows.RibbonButton))
                            ((RibbonCommandItem)ribbonPanel.Source.Items[i]).CommandHandler = m_Handler;
                    }

                // Kept so Destroy can remove the visibility subscription from this tab.
                m_rbTab = tab;
                ReadOnlyObservableCollection<Autodesk.Windows.RibbonPanel> ribbonPanels = tab.Panels;
                for (int j = 0; j < ribbonPanels.Count; j++)
                {
                    Autodesk.Windows.RibbonPanel uiPanel = ribbonPanels[j];
                    // Panels are matched by title; only the first panel with the localized panel
                    // name gets key tips, because of the break below.
                    if (uiPanel.Source.Title == DS.LocalizedStrings.RibbonPanelName)
                    {
                        for (int k = 0; k < uiPanel.Source.Items.Count; k++)
                        {
                            Autodesk.Windows.RibbonItem item = uiPanel.Source.Items[k];
                            // Key tips are matched by displayed text; the integration button may
                            // already show the disable text, since UpdateIntegrationState has run.
                            if (item.Text == DS.LocalizedStrings.RibbonBtnReloadXref)
                                item.KeyTip = Constants.ReloadLinkKeyTip;
                            else if (item.Text == DS.LocalizedStrings.RibbonBtnDocProp)
                                item.KeyTip = Constants.DocPropKeyTip;
                            else if (item.Text == DS.LocalizedStrings.RibbonBtnOpt)
                                item.KeyTip = Constants.OptionsKeyTip;
                            else if (item.Text == DS.LocalizedStrings.RibbonBtnUpdateServerCopy)
                                item.KeyTip = Constants.UpdateServerCopyKeyTip;
                            else if (item.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject)
                                item.KeyTip = Constants.OpenLocalProjectKeyTip;
                            else if (item.Text == DS.LocalizedStrings.RibbonBtnEnableIntegration || item.Text == DS.LocalizedStrings.RibbonBtnDisableIntegration)
                                item.KeyTip = Constants.IntegrationStateKeyTip;
                            else if (item.Text == DS.LocalizedStrings.RibbonBtnHelp)
                                item.KeyTip = Constants.HelpKeyTip;
                        }//for
                        break;
                    }//if
                }//for
            }//if
        }//InitializeItems

        /// <summary>
        /// Removes the visibility handler from the tab stored by InitializeItems, so it depends on
        /// that method having created the panel.
        /// </summary>
        public void Destroy()
        {
            m_rbTab.PropertyChanged -= m_pPropertyChangedDelegate;
        }

        /// <summary>
        /// Decides, for the given Revit document, whether the document properties, reload-links and
        /// update-server-copy buttons are enabled.
        /// </summary>
        public void ValidateItems(Autodesk.Revit.DB.Document pDocument)
        {
            // A zero document ID disables all three buttons and skips the integration-state
            // refresh.
            IntPtr lDocID = Utils.GetDocumentID(pDocument);
            if (lDocID == IntPtr.Zero)
            {
                m_pbDocProp.Enabled = false;
                m_pbReloadXref.Enabled = false;
                m_pbUpdateServerCopy.Enabled = false;
            }
            else
            {
                UpdateIntegrationState();
                // Lookup order is application ID, then document path, then for workshared models
                // the user-visible central model path.
                DS.DsDocument lDoc = DS.DocStorage.Instance.GetDocumentByAppID(lDocID);
                if (null == lDoc) //the doc is not registered
                {
                    lDoc = DS.DocStorage.Instance.GetDocumentByAppPath(pDocument.PathName);
                    if (null == lDoc && pDocument.IsWorkshared)
                        lDoc = DS.DocStorage.Instance.GetDocumentByAppPath(ModelPathUtils.ConvertModelPathToUserVisiblePath(pDocument.GetWorksharingCentralModelPath()));
                    // A document found by none of the lookups disables all three buttons, though
                    // the integration state has already been refreshed.
                    if (null == lDoc)
                    {
                        m_pbDocProp.Enabled = false;
                        m_pbReloadXref.Enabled = false;
                        m_pbUpdateServerCopy.Enabled = false;
                        return;
                    }
                }
                // The reload decision is the same for remote and local documents and is made
                // before the branch.
                m_pbReloadXref.Enabled = IsReloadLinksEnabled(lDoc);

                // Remote documents enable properties and update-server-copy, and then turn update
                // back off when read-only or of the from-server-caused-copy type.
                if (lDoc.IsRemote)//central files, document is being saved on the server
                {
                    m_pbDocProp.Enabled = true;
                    m_pbUpdateServerCopy.Enabled = true;
                    //Disable UpdateServerCopy command if document is readonly
                    if (lDoc.IsReadOnly || lDoc.DocType == DS.DocType.dtFromServerCausedCopy)
                        m_pbUpdateServerCopy.Enabled = false;
                }
                else
                {
                    // A local document only enables properties when it is a server copy;
                    // update-server-copy is always off for local documents.
                    if (lDoc.DocType == DS.DocType.dtServerCopy)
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
        /// Returns null for a null tab, an empty title, a failed reflection call or any logged
        /// exception; the ref panel is only assigned on success.
        /// </summary>
        public static Autodesk.Revit.UI.RibbonPanel CreatePanel(Autodesk.Windows.RibbonTab ribbonTab, string panelTitle, ref Autodesk.Windows.RibbonPanel windowspanel)
        {
            try
            {
                if (ribbonTab == null)
                {
                    return null;
                }
                if (string.IsNullOrEmpty(panelTitle))
                {
                    return null;
                }
                var rpSource = new RibbonPanelSource();
                var rviuirp = new Autodesk.Windows.RibbonPanel() { Source = rpSource };
                // The Revit API wrapper is built before the panel joins the tab, so a failed
                // wrapper leaves the tab unchanged.
                var uipanel = UIPanel(rviuirp, ribbonTab.Id);
                if (null == uipanel)
                {
                    return null;
                }
                rviuirp.Source.Name = panelTitle;
                rviuirp.Source.Title = panelTitle;
                // The panel Id joins tab Id and title with a percent sign, e.g. "PWRevitIntegr_ID"
                // and "Main" give "PWRevitIntegr_ID%Main".
                rviuirp.Source.Id = String.Format("{0}%{1}", ribbonTab.Id, panelTitle);
                windowspanel = rviuirp;
                ribbonTab.Panels.Add(rviuirp);

                return uipanel;
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }

            return null;
        }

        /// <summary>
        /// Wraps a Windows ribbon panel in the Revit API RibbonPanel type through reflection over
        /// its non-public instance constructor taking the panel and a parent ID.
        /// </summary>
        public static Autodesk.Revit.UI.RibbonPanel UIPanel(Autodesk.Windows.RibbonPanel panel, string sParentID)
        {
            try
            {
                Type rtype = typeof(Autodesk.Revit.UI.RibbonPanel);
                System.Reflection.ConstructorInfo constructorInfo = rtype.GetConstructor(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic, null, new[] { typeof(Autodesk.Windows.RibbonPanel), typeof(string) }, null);
                object[] param = new object[] { panel, sParentID };
                // If no matching constructor exists, GetConstructor returns null and the Invoke
                // call throws; the catch logs it and null is returned.
                return (Autodesk.Revit.UI.RibbonPanel)constructorInfo.Invoke(param);
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }

            return null;
        }

            //-------------------------------------------------------------
            //              Event handlers
            //-------------------------------------------------------------
            public void PropertyChangedHandler(object sender, PropertyChangedEventArgs e)
        {
            // A non-tab sender makes the cast throw, and a null property name makes Equals throw;
            // both are caught and logged.
            try
            {
                if (e.PropertyName.Equals("IsVisible"))
                {
                    Autodesk.Windows.RibbonTab pTab = (Autodesk.Windows.RibbonTab)sender;
                    if (null != pTab)
                    {
                        // Any attempt to hide the tab is reversed at once, which keeps the tab on
                        // the ribbon.
                        if (!pTab.IsVisible)
                        {
                            pTab.IsVisible = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }
        }

        //--------------------------------------------------------------
        //                       Ribbon UI items
        //--------------------------------------------------------------

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool UpdateIntegrationState()
        {
            // The toggle is enabled only when no documents are registered and the general switch
            // is not off.
            bool muteDMS = DS.DocStorage.Instance.DocumentCount == 0 && !DS.DocStorage.Instance.GeneralDMSOFF;

            string btnText = DS.LocalizedStrings.RibbonBtnEnableIntegration;
            string toolTip = DS.LocalizedStrings.RibbonBtnEnableIntegrationToolTip;
            //There could be The documents opened. IntegrationEnabled is true automatically
            //if general DMS switch is off and there are not opened DMS self handled documents
            if (!DS.DocStorage.Instance.GeneralDMSOFF && DS.DocStorage.Instance.IntegrationEnabled)
            {
                btnText = DS.LocalizedStrings.RibbonBtnDisableIntegration;
                toolTip = DS.LocalizedStrings.RibbonBtnDisableIntegrationToolTip;
                if (0 != DS.DocStorage.Instance.DocumentCount)
                    toolTip += String.Format("{0}{1}", "\n", DS.LocalizedStrings.RibbonBtnDisableIntegrationTemporaryProhibitedToolTip);
            }
            else if (DS.DocStorage.Instance.GeneralDMSOFF)
                toolTip += String.Format("{0}{1}", "\n", DS.LocalizedStrings.RibbonBtnEnableIntegrationProhibitedToolTip);


            m_pbIntegrationState.ItemText = btnText;
            m_pbIntegrationState.Enabled = muteDMS;
            m_pbIntegrationState.ToolTip = toolTip;
            // Returns true on every path that reaches it; the U1 attribute marshals the bool as a
            // single byte.
            return true;
        }
        //This handles enable state of reload xref button. There could be Revit links
        //or server links. or even YourServer addin links. There could be temporary
        //added link to the command
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool IsReloadLinksEnabled(DS.DsDocument oDoc)
        {
            // A document of one of the four listed types with at least one server link enables
            // reloading; any other case, including a null document, falls back to
            // IntegrationServices.CanReloadLinks.
            if (null != oDoc)
            {
                if (DS.DocType.dtServerCopy == oDoc.DocType
                    || DS.DocType.dtServerSelfHandled == oDoc.DocType
                    || DS.DocType.dtSelfHandled == oDoc.DocType
                    || DS.DocType.dtFromServerCausedCopy == oDoc.DocType)
                {
                    if (oDoc.ServerLinksCount > 0)
                        return true;
                }
            }
            return IntegrationServices.CanReloadLinks;
        }

        public static void ValidateRibbonState()
        {
            // BeginInvoke queues the refresh on the main thread dispatcher without waiting, so
            // callers on other threads return at once.
            UpdateRibbonStateDelegate d = new UpdateRibbonStateDelegate(UpdateRibbonState);
            PWRevitIntegr.RevitPlugin.Instance.MainThreadDispatcher.BeginInvoke(d, null);
        }

        /// <summary>
        /// Event-handler signature for the same queued refresh; sender and arguments are ignored.
        /// </summary>
        public static void ValidateRibbonStateHandler(object pObj, EventArgs pArgs)
        {
            ValidateRibbonState();
        }

        public static void SetToolTip(string sText, PushButton pBtn)
        {
            // Writes the tooltip of the shared integration-state button, which InitializeItems
            // must have assigned.
            m_pbIntegrationState.ToolTip = sText;
        }

        public static PushButton IntegrationStateBtn
        {
            get
            {
                // Null until InitializeItems has added the button.
                return m_pbIntegrationState;
            }
        }

        public static Bitmap GetBitmapFromResources(string sImageSourcePath)
        {
            // Builds a GDI+ Bitmap from the resource stream; a missing resource or a logged
            // exception yields null.
            Bitmap result = null;
            try
            {
                System.Windows.Resources.StreamResourceInfo sri = System.Windows.Application.GetResourceStream(new Uri(sImageSourcePath));
                if (null != sri)
                    result = new Bitmap(sri.Stream);

            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }
            return result;
        }

        private static System.Windows.Media.Imaging.BitmapImage GetBitmapImageFromResources(string sImageSourcePath)
        {
            System.Windows.Media.Imaging.BitmapImage result = null;
            try
            {
                // The resource stream is only used to check that the resource exists; the
                // BitmapImage is then built from the same URI.
                Uri UriSource = new Uri(sImageSourcePath);
                System.Windows.Resources.StreamResourceInfo sri = System.Windows.Application.GetResourceStream(UriSource);
                if (null != sri)
                    result = new System.Windows.Media.Imaging.BitmapImage(UriSource);

            }
            catch (Exception ex)
            {
                DS.Logger.WriteError(ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Delegate type matching UpdateRibbonState, needed to pass it to Dispatcher.BeginInvoke.
        /// </summary>
        private delegate void UpdateRibbonStateDelegate();
        static void UpdateRibbonState()
        {
            // Makes WPF raise RequerySuggested, so commands re-evaluate whether they can execute
            // and the ribbon buttons refresh their enabled state.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }
        /// <summary>
        /// Set only when InitializeItems created the panel; Destroy reads it.
        /// </summary>
        private Autodesk.Windows.RibbonTab m_rbTab = null;
        /// <summary>
        /// Static so that the static UpdateIntegrationState, SetToolTip and IntegrationStateBtn can
        /// reach the button without an instance.
        /// </summary>
        private static Autodesk.Revit.UI.PushButton m_pbIntegrationState = null;
        /// <summary>
        /// These three buttons are assigned in InitializeItems and dereferenced by ValidateItems,
        /// which must therefore run afterwards.
        /// </summary>
        private PushButton m_pbDocProp;
        private PushButton m_pbReloadXref;
        private PushButton m_pbUpdateServerCopy;

        bool m_bIsCurrentDocFamily;
        bool m_bIslastDocIsFamily;
        bool m_bIsRibbonProcessedForFamily;

        /// <summary>
        /// Kept in a field so the handler assigned to the ribbon buttons stays referenced by this
        /// instance.
        /// </summary>
        RevitCustomCMDHandler m_Handler;

        /// <summary>
        /// Same delegate instance for subscribing in InitializeItems and unsubscribing in Destroy.
        /// </summary>
        System.ComponentModel.PropertyChangedEventHandler m_pPropertyChangedDelegate;
    }//RevitUI    

}
