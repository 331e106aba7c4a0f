/*
 * Builds, finds and keeps up the DMS ribbon tab inside AutoCAD. Initialize subscribes to ribbon
 * palette creation and to Application.Idle. When the palette set appears, PopulateRibbonTab reads
 * a .cuix menu package and a .dll of the same name for images, and builds panels, rows and buttons
 * into a new tab; InternalShowRibbonTab then picks and shows that tab, raises RibbonInitialised
 * and adds the Integration panel with its on/off button. On the first idle tick after a tab
 * exists, button images, tooltips and Quick Access Toolbar entries are patched, and the
 * Integration panel is moved to the end. The cmdInfos dictionary filled during parsing is shared
 * by button creation, the idle fix-up and AddButtonToPanel, so parsing has to run before them.
 */
using System;
using System.Windows.Media;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.Windows;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Drawing;
using Autodesk.AutoCAD.ApplicationServices;
using System.Windows.Interop;
using System.Windows;
using Autodesk.AutoCAD.Customization;
using Autodesk.AutoCAD.Internal;
using static ODMAManagedArx.odmaClient;

namespace ODMAManagedArx
{
    /// <summary>
    /// Working with ribbons
    /// </summary>
    public class PWRibbon
    {
        /// <summary>
        /// Data for one MenuMacro read from the package's MenuGroup.cui part, keyed in cmdInfos by
        /// UID and used to build and patch buttons.
        /// </summary>
        private class CommandInformation
        {
            /// <summary>
            /// Value of the MenuMacro UID attribute; buttons use it as both Id and MenuMacroId.
            /// </summary>
            public string UID
            {
                get;
                set;
            }
            /// <summary>
            /// Decoded from a resource in the companion DLL; stays null when the macro names no
            /// image or the resource is missing.
            /// </summary>
            public ImageSource SmallImage
            {
                get;
                set;
            }
            public ImageSource LargeImage
            {
                get;
                set;
            }
            /// <summary>
            /// Macro text with each "^C" turned into character 3, always ending in a space, passed
            /// to RibbonCommandHandler.
            /// </summary>
            public string Command
            {
                get;
                set;
            }
            /// <summary>
            /// Taken from the macro's HelpString element.
            /// </summary>
            public string ToolTip
            {
                get;
                set;
            }
        }

        /// <summary>
        /// Win32 imports used to load the companion resource DLL and read raw image resources from
        /// it.
        /// </summary>
        internal static class NativeMethods
        {
            [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "GetShortPathName", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
            public static extern uint GetShortPathName(string lpszLongPath, System.Text.StringBuilder lpszShortPath, int cchBuffer);

            [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "LoadLibrary", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
            public static extern IntPtr LoadLibrary(string lpLibFileName);

            [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "FreeLibrary")]
            public static extern bool FreeLibrary(IntPtr hModule);

            [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "LoadBitmap", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
            public static extern IntPtr LoadBitmap(IntPtr hInstance, string lpBitmapName);

            /// <summary>
            /// Called with RT_RCDATA as the type, so image resources are looked up by name among
            /// raw-data resources.
            /// </summary>
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Portability", "CA1901:PInvokeDeclarationsShouldBePortable")]
            [System.Runtime.InteropServices.DllImport("Kernel32.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
            public static extern IntPtr FindResource(IntPtr hModule, string lpName, UInt32 lpType);

            [System.Runtime.InteropServices.DllImport("Kernel32.dll", EntryPoint = "LoadResource", CharSet = System.Runtime.InteropServices.CharSet.Auto, SetLastError = true)]
            public static extern IntPtr LoadResource(IntPtr hModule, IntPtr hResInfo);

            [System.Runtime.InteropServices.DllImport("Kernel32.dll", EntryPoint = "SizeofResource", CharSet = System.Runtime.InteropServices.CharSet.Auto, SetLastError = true)]
            public static extern UInt32 SizeofResource(IntPtr hModule, IntPtr hResInfo);
        }
        #region fields
        /// <summary>
        /// Tab name compared, upper-cased, against each ribbon tab; also the Tag put on tabs built
        /// by CreateRuntimeRibbon, which marks the tab to prefer.
        /// </summary>
        private const string sPW_ShortID = "DMS_SHORT";
        /// <summary>
        /// Joined with the tab UID in PopulateRibbonTab: "DMS." + "DMS_SHORT" gives
        /// "DMS.DMS_SHORT", the Id that InternalShowRibbonTab also matches.
        /// </summary>
        private const string _IDprefix   = "DMS.";
        public const string sPW_IntegrationPanelId = "DMS_INTEGRATION";
        /// <summary>
        /// Tabs whose upper-cased name equals this are hidden each time InternalShowRibbonTab runs.
        /// </summary>
        private const string sPW_ID = "PROJECTWISE";
        /// <summary>
        /// Set to the most recently constructed object; a second construction only logs an error
        /// and replaces it.
        /// </summary>
        public static PWRibbon Instance = null;
        private IDmsOnOffProvider m_DmsOnOffprovider;
        private bool m_bInitiliazed = false;
        /// <summary>
        /// Panels this class adds buttons to, keyed by panel display name; filled by CreatePanel
        /// and read by AddButtonToPanel, ValidatePanelState, RestoreIntegrationPanelPlace and the
        /// Quick Access Toolbar sync.
        /// </summary>
        private Dictionary<string, RibbonPanel> m_managedPanels = new Dictionary<string, RibbonPanel>();
        /// <summary>
        /// Tab chosen by InternalShowRibbonTab or built by CreateRuntimeRibbon; while null,
        /// CreatePanel returns false and the idle fix-up waits.
        /// </summary>
        private RibbonTab m_projectWiseTab = null;
        /// <summary>
        /// Both handlers are kept in fields so the same delegate instance can later be removed from
        /// its event.
        /// </summary>
        private EventHandler palletesetCreatedEventHandler;
        private EventHandler onIdleEventHandler;
        bool m_bShowRibbonTabInProgress = false;
        #endregion

        /// <summary>
        /// The Win32 RT_RCDATA resource type (raw data).
        /// </summary>
        const uint RT_RCDATA = 10;

        /// <summary>
        /// Null until PopulateRibbonTab runs; each run replaces it with a new dictionary.
        /// </summary>
        private Dictionary<string, CommandInformation> cmdInfos = null;

        #region events
        /// <summary>
        /// Raised on every successful InternalShowRibbonTab, before the Integration commands are
        /// added.
        /// </summary>
        public event EventHandler RibbonInitialised;
        #endregion

        #region ctor
        /// <summary>
        /// The provider is handed to DmsOnOffCommandHandler and read by ValidatePanelState to
        /// decide whether panels are enabled.
        /// </summary>
        public PWRibbon(IDmsOnOffProvider provider)
        {
            if (Instance != null)
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "Secondary ribbon PWRibbon service creation, ribbon can work wrong");
            Instance = this;
            m_DmsOnOffprovider = provider;
        }
        #endregion

        #region interface implementation

        public bool Initiliazed
        {
            get { return m_bInitiliazed; }
        }
        /// <summary>
        /// Idle fires again and again; this handler stays subscribed until a tab exists, then
        /// removes itself, so the fix-up below runs once per Initialize.
        /// </summary>
        private void Application_OnIdle(object sender, EventArgs e)
        {
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Enter: PWRibbon.Application_OnIdle");
            if (null == m_projectWiseTab)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Leave: PWRibbon.Application_OnIdle, to m_projectWiseTab");
                return;
            }
            // Removed before the work begins so a later idle tick cannot run the fix-up a second
            // time.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle -= onIdleEventHandler;
            RestoreIntegrationPanelPlace();

            // Walks top-level items of every panel; FixRibbonItem recurses into row panels itself.
            foreach (RibbonPanel panel in m_projectWiseTab.Panels)
            {
                foreach (RibbonItem item in panel.Source.Items)
                {
                    FixRibbonItem(item, panel);
                }
            }
            // Buttons may have new handlers or images by now, so their enabled state is asked for
            // again.
            DmsOnOffCommandHandler.RaiseCanExecuteChanged();
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Leave: PWRibbon.Application_OnIdle");
        }
        /// <summary>
        /// function intializes the PW specific menu in the menu bar
        /// </summary>
        public bool Initialize()
        {
            // Only subscribes; the tab is built later in RibbonServices_RibbonPaletteSetCreated
            // and fixed up on idle. Each call adds another set of subscriptions.
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Enter: PWRibbon.Initialize");
            palletesetCreatedEventHandler = new EventHandler(RibbonServices_RibbonPaletteSetCreated);
            RibbonServices.RibbonPaletteSetCreated += palletesetCreatedEventHandler;
            onIdleEventHandler = new EventHandler(Application_OnIdle);
            Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle += onIdleEventHandler;
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Leave: PWRibbon.Initialize");
            // A theme change only swaps the on/off button image.
            ActiveThemeColor.Instance().ColorThemeChanged += new ColorThemeChangedEventHandler(PWRibbon_ColorThemeChanged);
            return true;
        }

        private void PWRibbon_ColorThemeChanged(object sender, EventArgs e)
        {
            DmsOnOffCommandHandler.UpdateButtonImage();
        }
        /// <summary>
        /// Sets the visibilty of the pw ribbon 
        /// </summary>
        /// <param name="bShow"></param>
        private bool InternalShowRibbonTab(bool bShow)
        {
            // Each of the three checks returns false without changes, so ShowRibbonTab can fall
            // back to building the tab itself.
            if (null == RibbonServices.RibbonPaletteSet)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "InternalShowRibbonTab: no ribbon palette set yet");
                return false;
            }
            if (null == RibbonServices.RibbonPaletteSet.RibbonControl)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "InternalShowRibbonTab: no ribbon control yet");
                return false;
            }
            if (null == RibbonServices.RibbonPaletteSet.RibbonControl.Tabs)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "InternalShowRibbonTab: no ribbon tabs yet");
                return false;
            }

            // bRetVal is true when at least one tab matches by name or Id, whether or not it
            // carries the tag.
            bool bRetVal = false;
            RibbonTab uiTabToDelete = null;
            RibbonTab uiTabToKeep = null;
            for (int i = 0; i < RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.Count; i++)
            {
                RibbonTab tab = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs[i];
                if (null != tab.Name)
                {
                    string tabName = tab.Name.ToUpper();
                    // A tab matches by upper-cased Name "DMS_SHORT" or by Id "DMS.DMS_SHORT";
                    // every match gets the requested visibility.
                    if ((sPW_ShortID == tabName) || tab.Id.Equals("DMS.DMS_SHORT"))
                    {
                        tab.IsVisible = bShow;
                        bRetVal = true;
                        // A tab tagged "DMS_SHORT" was built by CreateRuntimeRibbon and is
                        // preferred; any other match is kept as a fallback. With several of either
                        // kind, the last one found wins.
                        if ((null != tab.Tag) && (tab.Tag.ToString() == sPW_ShortID))
                            uiTabToKeep = tab;
                        else
                            uiTabToDelete = tab;
                    }
                    if (tabName == sPW_ID)
                    {
                        tab.IsVisible = false;
                    }
                }
            }

            // If a tagged tab exists, the untagged one is hidden even when bShow is true, so only
            // one DMS tab shows; when no tab matches, m_projectWiseTab keeps its earlier value.
            if (null != uiTabToKeep)
            {
                m_projectWiseTab = uiTabToKeep;//keep the good one
                if (null != uiTabToDelete)//hide the bad one
                    uiTabToDelete.IsVisible = false;
            }
            else
            {
                if (null != uiTabToDelete)
                    m_projectWiseTab = uiTabToDelete;
            }
            if (null != m_projectWiseTab)
            {
                // A matched tab without panels is filled from the menu package, which also fills
                // cmdInfos.
                if (m_projectWiseTab.Panels.Count == 0)
                {
                    PopulateRibbonTab(PWLocaleMgr.GetMenuFilePath(), m_projectWiseTab);
                }
            }

            if (false == bRetVal)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "InternalShowRibbonTab: no tabs found:" + sPW_ShortID);
            }
            else
            {
                // Integration commands are added only after a match; AddExtraIntegrationCommands
                // does nothing new if the panel is already there.
                if (RibbonInitialised != null)
                    RibbonInitialised(this, new System.EventArgs());
                AddExtraIntegrationCommands();
                m_bInitiliazed = true;
            }
            return bRetVal;
        }
        /// <summary>
        /// Exact type checks are used, so subclasses of RibbonCommandButton or RibbonRowPanel are
        /// passed over; row panels are walked recursively with the same parent panel.
        /// </summary>
        private void FixRibbonItem(RibbonItem oRI, RibbonPanel oRP)
        {
            if (typeof(RibbonCommandButton) == oRI.GetType())
            {
                RibbonCommandButton oRCB = (RibbonCommandButton)oRI;

                CommandInformation info = null;
                // Images from the menu package only fill gaps; images a button already has are
                // kept.
                if (cmdInfos != null && cmdInfos.TryGetValue(oRCB.MenuMacroId, out info) && info != null)
                {
                    if (null == oRCB.LargeImage && null != info.LargeImage)
                        oRCB.LargeImage = info.LargeImage;
                    if (null == oRCB.Image && null != info.SmallImage)
                        oRCB.Image = info.SmallImage;
                }

                // The collapsed panel image is taken from the first button met that has a large
                // image, since it is set only while still null.
                if (null == oRP.CollapsedPanelImage && null != oRCB.LargeImage)
                    oRP.CollapsedPanelImage = oRCB.LargeImage;

                // A RibbonMenuMacro in Tag (not put there by this class) supplies the tooltip
                // text, then Tag is cleared so the text is not applied again.
                if (null != oRCB.Tag && typeof(Autodesk.AutoCAD.Internal.Windows.RibbonMenuMacro) == oRCB.Tag.GetType())
                {
                    Autodesk.AutoCAD.Internal.Windows.RibbonMenuMacro oTmpMacro = (Autodesk.AutoCAD.Internal.Windows.RibbonMenuMacro)oRCB.Tag;
                    oRCB.ToolTip = oTmpMacro.ToolTipData.BasicContent;
                    oRCB.Tag = null;
                }
                // Quick Access Toolbar buttons pointing at this button, by Id or MenuMacroId, get
                // its image and tooltip.
                foreach (RibbonItem QATitem in ComponentManager.QuickAccessToolBar.Items)
                {
                    if (typeof(RibbonCommandButton) == QATitem.GetType())
                    {
                        RibbonCommandButton QATbutton = (RibbonCommandButton)QATitem;
                        if (QATbutton.MenuMacroId != null)
                        {
                            if ((oRCB.Id == QATbutton.MenuMacroId) ||
                                (oRCB.MenuMacroId == QATbutton.MenuMacroId))
                            {
                                QATbutton.Image = oRCB.Image;
                                QATbutton.ToolTip = oRCB.ToolTip;
                                QATbutton.Tag = null;
                                //if we are already in the our tab
                                bool bFound = false;
                                // The command handler is copied only when a managed panel holds an
                                // item whose Id equals the toolbar button's MenuMacroId, so
                                // toolbar copies of those buttons run the same handler.
                                foreach (RibbonPanel oRPtmp in m_managedPanels.Values)
                                {
                                    foreach (RibbonItem item in oRPtmp.Source.Items)
                                    {
                                        if (item.Id == QATbutton.MenuMacroId)
                                        {
                                            QATbutton.CommandHandler = oRCB.CommandHandler;
                                            bFound = true;
                                            break;
                                        }
                                    }
                                    if (bFound)
                                        break;
                                }
                            }
                        }
                    }
                }
            }
            else if (typeof(RibbonRowPanel) == oRI.GetType())
            {
                RibbonRowPanel oRRP = (RibbonRowPanel)oRI;
                foreach (RibbonItem item in oRRP.Items)
                {
                    FixRibbonItem(item, oRP);
                }
            }
        }

        /// <summary>
        /// Returns true only when the tab source "DMS_SHORT" is found and panels were parsed; any
        /// exception, such as a missing attribute or duplicate macro UID, is logged and gives
        /// false.
        /// </summary>
        private bool PopulateRibbonTab(string cuixFileName, RibbonTab ribTab)
        {
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_WARNING, "Trying to create ribbon tab in runtime");
            try
            {
                MenuPackage mp = new MenuPackage();
                // The .cuix file is a package whose MenuGroup.cui part holds the macros and
                // RibbonRoot.cui part holds the ribbon layout.
                if (!mp.OpenPackageForRead(cuixFileName))
                {
                    return false;
                }
                Stream istrm = mp.GetPartStreamForRead("MenuGroup.cui");
                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                xmlDoc.Load(istrm);
                istrm.Close();

                System.Xml.XmlNodeList cmdList = xmlDoc.SelectNodes(@"MenuGroup/MacroGroup/MenuMacro");
                // Images come from a DLL beside the package with the same name, e.g. "menu.cuix"
                // gives "menu.dll".
                IntPtr libraryData = NativeMethods.LoadLibrary(cuixFileName.Replace(".cuix", ".dll"));
                if (libraryData.Equals(null))
                {
                    return false;
                }

                // Built before any button is parsed, because ParseRibbonButton looks every button
                // up here.
                cmdInfos = new Dictionary<string, CommandInformation>();
                foreach (XmlNode cmdNode in cmdList)
                {
                    CommandInformation info = new CommandInformation();
                    info.UID = cmdNode.Attributes["UID"].Value;
                    // Only the children of the macro's first child element are read.
                    foreach (XmlNode macroNode in cmdNode.ChildNodes[0].ChildNodes)
                    {
                        if (macroNode.Name == "Command")
                        {
                            // "^C" becomes character 3, and a trailing space is added if missing,
                            // e.g. "^C^COPEN" becomes two character 3s, "OPEN" and a space.
                            info.Command = macroNode.InnerText.Replace(@"^C", "\x0003");
                            if (!info.Command.EndsWith(" ", StringComparison.OrdinalIgnoreCase))
                            {
                                info.Command += " ";
                            }
                        }
                        else if (macroNode.Name == "HelpString")
                            info.ToolTip = macroNode.InnerText;
                        else if (macroNode.Name == "SmallImage")
                            info.SmallImage = LoadImageSourceFromDll(libraryData, macroNode.Attributes["Name"].Value);
                        else if (macroNode.Name == "LargeImage")
                            info.LargeImage = LoadImageSourceFromDll(libraryData, macroNode.Attributes["Name"].Value);
                    }
                    // A repeated UID makes Add throw, which the outer catch turns into a false
                    // result.
                    cmdInfos.Add(info.UID, info);
                }
                // The library is freed after all macros are read; by then every image has already
                // been turned into an ImageSource.
                NativeMethods.FreeLibrary(libraryData);

                Stream icStrm = mp.GetPartStreamForRead("RibbonRoot.cui");
                XmlDocument packageXmlNew = new XmlDocument();
                packageXmlNew.Load(icStrm);
                icStrm.Close();

                // Only the tab source whose UID is "DMS_SHORT" is used; without it the tab is left
                // untouched.
                XmlNode rtsNode = packageXmlNew.SelectSingleNode(@"RibbonRoot/RibbonTabSourceCollection/RibbonTabSource[@UID = 'DMS_SHORT']");
                if (null == rtsNode)
                {
                    mp.Dispose();
                    return false;
                }

                // Id, Name and Title are set here so InternalShowRibbonTab can later match this
                // tab by name or Id.
                ribTab.Id = _IDprefix + rtsNode.Attributes["UID"].Value;
                ribTab.Name = rtsNode.Attributes["UID"].Value;
                ribTab.Title = rtsNode.Attributes["Text"].Value;

                // Every panel source in the package is parsed and added, not only those the tab
                // source lists.
                foreach (XmlNode ribbonRootNode in packageXmlNew.SelectNodes(@"RibbonRoot/RibbonPanelSourceCollection/RibbonPanelSource"))
                {
                    if (ribbonRootNode.Name == "RibbonPanelSource")
                    {
                        RibbonPanel ribbonPanel = ParseRibbonPanel(ribbonRootNode);
                        if (ribbonPanel != null)
                            ribTab.Panels.Add(ribbonPanel);
                    }
                }
                mp.Dispose();

                return true;
            }
            catch (System.Exception ex)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "Error while creating ribbon tab: " + ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Source.Name is not set here, while CreatePanel looks for existing panels by Source.Name.
        /// </summary>
        private RibbonPanel ParseRibbonPanel(XmlNode panelNode)
        {
            RibbonPanelSource ribbonPanelSource = new RibbonPanelSource();
            ribbonPanelSource.Title = panelNode.Attributes["Text"].Value;
            // Only RibbonRow children add content; items of each row are appended in document
            // order.
            foreach (XmlNode rowNode in panelNode.ChildNodes)
            {
                if (rowNode.Name == "RibbonRow")
                {
                    RibbonItemCollection items = ParseRibbonRow(rowNode, false);
                    if (items != null)
                    {
                        foreach (RibbonItem item in items)
                            ribbonPanelSource.Items.Add(item);
                    }
                }
            }

            // Throws if the panel node has no UID or Text attribute, which ends PopulateRibbonTab
            // with false.
            return new RibbonPanel { UID = panelNode.Attributes["UID"].Value, Source = ribbonPanelSource };
        }

        /// <summary>
        /// Every item in a nested row panel is followed by a RibbonRowBreak, so each one stands on
        /// its own line; e.g. buttons X and Y give X, break, Y, break.
        /// </summary>
        private RibbonRowPanel ParseRibbonRowPanel(XmlNode rowPanelNode)
        {
            RibbonRowPanel ribbonRowPanel = new RibbonRowPanel();
            try
            {
                // A TopJustify value that bool.Parse cannot read is ignored, leaving the default.
                if (rowPanelNode.Attributes != null && rowPanelNode.Attributes["TopJustify"] != null)
                {
                    ribbonRowPanel.IsTopJustified = bool.Parse(rowPanelNode.Attributes["TopJustify"].Value);
                }
            }
            catch (System.Exception)
            {
            }
            foreach (XmlNode rowNode in rowPanelNode.ChildNodes)
            {
                if (rowNode.Name == "RibbonRow")
                {
                    RibbonItemCollection items = ParseRibbonRow(rowNode, true);
                    if (items.Count > 0)
                    {
                        foreach (RibbonItem item in items)
                        {
                            ribbonRowPanel.Items.Add(item);
                            ribbonRowPanel.Items.Add(new RibbonRowBreak());
                        }
                    }
                }
            }
            return ribbonRowPanel;
        }

        /// <summary>
        /// At panel level (inRibRowPanel false) the result starts with one row panel that gets all
        /// the row's buttons, followed by any nested row panels; inside a row panel, buttons are
        /// returned directly.
        /// </summary>
        private RibbonItemCollection ParseRibbonRow(XmlNode rowNode, bool inRibRowPanel)
        {
            RibbonItemCollection rbCollection = new RibbonItemCollection();
            // Worked case at panel level: button A, row panel P, button B gives [row panel {A, B},
            // P], because buttons always go into the first row panel whatever their position.
            RibbonRowPanel rowPanel = new RibbonRowPanel();
            if (!inRibRowPanel)
                rbCollection.Add(rowPanel);
            foreach (XmlNode buttonNode in rowNode.ChildNodes)
            {
                if (buttonNode.Name == "RibbonCommandButton")
                {
                    RibbonButton button = ParseRibbonButton(buttonNode);
                    if (button != null)
                    {
                        if (inRibRowPanel)
                            rbCollection.Add(button);
                        else
                            rowPanel.Items.Add(button);
                    }
                }
                else if (buttonNode.Name == "RibbonRowPanel")
                {
                    // Nested row panels are always added to the returned collection, in both
                    // modes.
                    RibbonRowPanel internalRowPanel = ParseRibbonRowPanel(buttonNode);
                    if (internalRowPanel != null)
                        rbCollection.Add(internalRowPanel);
                }
            }
            return rbCollection;
        }

        /// <summary>
        /// Returns null when cmdInfos has no macro for the MenuMacroID attribute, so such buttons
        /// are dropped; cmdInfos has to be filled first.
        /// </summary>
        private RibbonButton ParseRibbonButton(XmlNode buttonNode)
        {
            //trap for non existing UID
            if (!cmdInfos.ContainsKey(buttonNode.Attributes["MenuMacroID"].Value))
            {
                return null;
            }
            CommandInformation cmdInfo = cmdInfos[buttonNode.Attributes["MenuMacroID"].Value];

            RibbonCommandButton button = new RibbonCommandButton();
            button.Text = buttonNode.Attributes["Text"].Value;
            // Id and MenuMacroId both take the macro UID, which FixRibbonItem uses to match
            // cmdInfos and toolbar buttons.
            button.Id = cmdInfo.UID;
            button.MenuMacroId = cmdInfo.UID;

            button.UID = "DMS";
            button.GroupName = "DMSMacros";
            button.Image = cmdInfo.SmallImage;
            button.LargeImage = cmdInfo.LargeImage;
            // The handler is given the macro text prepared in PopulateRibbonTab, with its trailing
            // space.
            button.CommandHandler = new RibbonCommandHandler(cmdInfo.Command);

            // An unknown ButtonStyle falls through and leaves the button's default size,
            // orientation and text setting.
            switch (buttonNode.Attributes["ButtonStyle"].Value)
            {
                case "LargeWithText":
                    button.Orientation = System.Windows.Controls.Orientation.Vertical;
                    button.Size = RibbonItemSize.Large;
                    button.ShowText = true;
                    break;
                case "LargeWithoutText":
                    button.Orientation = System.Windows.Controls.Orientation.Vertical;
                    button.Size = RibbonItemSize.Large;
                    button.ShowText = false;
                    break;
                case "SmallWithText":
                    button.Orientation = System.Windows.Controls.Orientation.Horizontal;
                    button.Size = RibbonItemSize.Standard;
                    button.ShowText = true;
                    break;
                case "SmallWithoutText":
                    button.Orientation = System.Windows.Controls.Orientation.Horizontal;
                    button.Size = RibbonItemSize.Standard;
                    button.ShowText = false;
                    break;
            }
            button.ShowImage = true;
            button.ToolTip = cmdInfo.ToolTip;
            return button;
        }
        /// <summary>
        /// Converts a GDI+ bitmap to a WPF ImageSource by way of an icon handle; null in gives null
        /// out.
        /// </summary>
        public static ImageSource ImageSourceFromBitmap(Bitmap img)
        {
            if (img == null)
                return null;
            IntPtr ptrObject = img.GetHicon();
            ImageSource source = Imaging.CreateBitmapSourceFromHIcon(ptrObject, System.Windows.Int32Rect.Empty,
                                                                   System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
            return source;
        }
        /// <summary>
        /// Returns null when the resource is missing, has zero length or cannot be loaded.
        /// </summary>
        private ImageSource LoadImageSourceFromDll(IntPtr hInstance, string Id)
        {
            Bitmap bmp = null;
            IntPtr hRes = NativeMethods.FindResource(hInstance, Id, RT_RCDATA);
            if (IntPtr.Zero != hRes)
            {
                UInt32 length = NativeMethods.SizeofResource(hInstance, hRes);
                if (0 != length)
                {
                    IntPtr hData = NativeMethods.LoadResource(hInstance, hRes);
                    if (IntPtr.Zero != hData)
                    {
                        byte[] bits = new byte[length];
                        // Resource bytes are copied into a managed array before decoding.
                        System.Runtime.InteropServices.Marshal.Copy(hData, bits, 0, (int)length);
                        using (MemoryStream stream = new MemoryStream(bits))
                        {
                            bmp = (System.Drawing.Bitmap)System.Drawing.Image.FromStream(stream);
                        }
                    }
                }
            }
            if (bmp == null)
                return null;
            // The top-right pixel's color is taken as the background and made transparent
            // throughout the image.
            bmp.MakeTransparent(bmp.GetPixel(bmp.Width - 1, 0));

            // Converted through an icon handle, as in ImageSourceFromBitmap.
            return Imaging.CreateBitmapSourceFromHIcon(bmp.GetHicon(),
                                                       System.Windows.Int32Rect.Empty,
                                                       System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
        }
        /// <summary>
        /// Builds a WPF BitmapImage from a stream; Freeze makes it read-only so it can be used from
        /// other threads.
        /// </summary>
        private ImageSource LoadImageFromStream(Stream stream)
        {
            System.Windows.Media.Imaging.BitmapImage bitmapImage = new System.Windows.Media.Imaging.BitmapImage();
            bitmapImage.BeginInit();
            bitmapImage.StreamSource = stream;
            bitmapImage.EndInit();
            bitmapImage.Freeze();
            return bitmapImage;
        }

        /// <summary>
        /// Expects RibbonServices.RibbonPaletteSet to exist; both callers call it only once a
        /// palette set is present.
        /// </summary>
        private bool CreateRuntimeRibbon()
        {
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Enter: PWRibbon.CreateRuntimeRibbon");
            RibbonTab ribTab = new RibbonTab();

            if (PopulateRibbonTab(PWLocaleMgr.GetMenuFilePath(), ribTab))
            {
                RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.Add(ribTab);
                // The Tag is what makes InternalShowRibbonTab prefer this tab over an untagged tab
                // with the same name or Id.
                ribTab.Tag = sPW_ShortID;
                m_projectWiseTab = ribTab;
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Leave: PWRibbon.CreateRuntimeRibbon, m_projectWiseTab set");
                return true;
            }
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Leave: PWRibbon.CreateRuntimeRibbon, m_projectWiseTab not set");
            return false;
        }

        /// <summary>
        /// Creates the Integration panel with the on/off button once; later calls only point the
        /// existing handler at the current tab.
        /// </summary>
        private void AddExtraIntegrationCommands()
        {
            // CreatePanel returns true only when it made a new panel, so the button is never added
            // twice.
            if (CreatePanel(LocalizedStrings.Integration, sPW_IntegrationPanelId))
            {
                RibbonCommandButton command = new RibbonCommandButton();
                command.Id = "ID_Off";
                command.MenuMacroId = "ID_Off";
                command.UID = "DMS";
                command.GroupName = "DMSMacros";
                command.Text = LocalizedStrings.EnableIntegration;
                command.Orientation = System.Windows.Controls.Orientation.Vertical;
                command.Size = RibbonItemSize.Large;
                command.ShowText = true;
                command.ShowImage = true;
                command.Image = ImageSourceFromBitmap(Resources.dmsoff_small);
                command.LargeImage = ImageSourceFromBitmap(Resources.dmsoff);
                // The handler gets the button and the tab so it can change them when integration
                // is switched.
                command.CommandHandler = new DmsOnOffCommandHandler(m_DmsOnOffprovider, command, m_projectWiseTab);
                m_managedPanels[LocalizedStrings.Integration].Source.Items.Add(command);

                // Buttons later added to the Integration panel through AddButtonToPanel go after
                // this break.
                RibbonPanelBreak panelBreak = new RibbonPanelBreak();
                m_managedPanels[LocalizedStrings.Integration].Source.Items.Add(panelBreak);
            }
            else
            {
                if (DmsOnOffCommandHandler.Instance != null)
                    DmsOnOffCommandHandler.Instance.m_projectWiseTab = m_projectWiseTab;
            }
        }

        #endregion

        /// <summary>
        /// Without a palette set, the call only subscribes through Initialize and returns; the tab
        /// appears once the palette set is created.
        /// </summary>
        public void ShowRibbonTab(bool bShow, bool bIsShortMenu)
        {
            if (m_bShowRibbonTabInProgress)
                return;
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "ShowRibbonTab");
            try
            {
                if (null == RibbonServices.RibbonPaletteSet)//i.e. we didnt come from EAI
                {
                    Initialize();
                    return;
                }
                // When no matching tab is found, a new one is built from the menu package and the
                // search is run again.
                if (!InternalShowRibbonTab(bShow))
                {
                    //try to create ribbon in runtime
                    if (CreateRuntimeRibbon())
                    {
                        InternalShowRibbonTab(bShow);
                    }
                }
            }
            catch (Exception ex)
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "Exception into PWRibbon::ShowRibbonTab method:" + ex.ToString());
            }
            m_bShowRibbonTabInProgress = false;
        }
        /// <summary>
        /// Runs once: the handler removes itself before building the tab.
        /// </summary>
        private void RibbonServices_RibbonPaletteSetCreated(object sender, EventArgs e)
        {
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Enter: PWRibbon.RibbonServices_RibbonPaletteSetCreated");
            RibbonServices.RibbonPaletteSetCreated -= palletesetCreatedEventHandler;
            if (!CreateRuntimeRibbon())
            {
                odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, "Creation of ribbon tab in runtime failed");
            }
            else
                InternalShowRibbonTab(true);
            // The hooks are attached whether or not the tab was built.
            DrawingCompare.Hooks.AttachRibbonHook();
            BlocksPalette.Instance.OverloadRibbonCommands();
            odmaClient.NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_TRACE, "Leave: PWRibbon.RibbonServices_RibbonPaletteSetCreated");
           
        }

        /// <summary>
        /// The uid is "DMS_" plus the name, e.g. "Tools" gives "DMS_Tools".
        /// </summary>
        public bool CreatePanel(string panelName)
        {
            return CreatePanel(panelName, "DMS_" + panelName);
        }
        /// <summary>
        /// Returns true only when a new panel is added; false means there is no tab yet or a panel
        /// of that name already exists.
        /// </summary>
        public bool CreatePanel(string panelName, string sUid)
        {
            if (m_projectWiseTab == null)
                return false;
            // An existing panel whose Source.Name equals panelName is registered under that name,
            // replacing any older entry, so buttons can still be added to it.
            foreach (RibbonPanel panel in m_projectWiseTab.Panels)
            {
                if (panel.Source.Name == panelName)
                {
                    if (m_managedPanels.ContainsKey(panelName))
                        m_managedPanels[panelName] = panel;
                    else
                        m_managedPanels.Add(panelName, panel);
                    return false;
                }
            }

            // The same uid is used for Id and UID of the source and panel.
            RibbonPanelSource panelBar = new RibbonPanelSource();
            panelBar.Id = sUid;
            panelBar.UID = sUid;
            panelBar.Title = panelName;
            panelBar.Name = panelName;

            RibbonPanel panel1 = new RibbonPanel();
            panel1.Source = panelBar;
            panel1.SourceId = panelBar.Id;
            panel1.UID = panelBar.UID;
            // Registering by name overwrites an older entry, so later calls address the newest
            // panel.
            if (m_managedPanels.ContainsKey(panelName))
                m_managedPanels[panelName] = panel1;
            else
                m_managedPanels.Add(panelName, panel1);
            m_projectWiseTab.Panels.Add(panel1);
            return true;
        }

        /// <summary>
        /// Enables a managed panel only when both the global and the current DMS switches of the
        /// provider are on; names not in m_managedPanels are ignored.
        /// </summary>
        public void ValidatePanelState(string panelName)
        {
            if (!m_managedPanels.ContainsKey(panelName))
                return;
            m_managedPanels[panelName].IsEnabled = m_DmsOnOffprovider.GlobalDmsEnabled && m_DmsOnOffprovider.DmsEnabled;
        }

        public void RestoreIntegrationPanelPlace()
        {
            // Moves the Integration panel to the end if it is not already last, e.g. panels [A,
            // Integration, B]: index 1 differs from 2, so the order becomes [A, B, Integration].
            // Called only after m_projectWiseTab is set.
            if (m_managedPanels.ContainsKey(LocalizedStrings.Integration) && m_projectWiseTab.Panels.Count - 1 != m_projectWiseTab.Panels.IndexOf(m_managedPanels[LocalizedStrings.Integration]))
            {
                m_projectWiseTab.Panels.Remove(m_managedPanels[LocalizedStrings.Integration]);
                m_projectWiseTab.Panels.Add(m_managedPanels[LocalizedStrings.Integration]);
            }
        }


        /// <summary>
        /// Adds a large vertical button to a panel already in m_managedPanels; other names are
        /// ignored.
        /// </summary>
        public void AddButtonToPanel(string panelName, string caption, string toolTip, string commandtoExecute,
                                                       string imageId, string macroID)
        {
            if (!m_managedPanels.ContainsKey(panelName))
                return;
            RibbonCommandButton command = new RibbonCommandButton();
            command.Text = caption;

            command.UID = "DMS";
            command.GroupName = "DMSMacros";
            command.Id = macroID;
            command.MenuMacroId = macroID;
            // The command gets a newline to end it, unlike package macros, which end in a space.
            command.CommandHandler = new RibbonCommandHandler(commandtoExecute + "\n");
            command.ToolTip = toolTip;
            // imageId picks a package macro whose images the button borrows; if cmdInfos is null
            // or lacks the key, the button has no image.
            if (cmdInfos != null && cmdInfos.ContainsKey(imageId))
            {
                CommandInformation cmd = null;
                cmd = cmdInfos[imageId];
                command.Image = cmd.SmallImage;
                command.LargeImage = cmd.LargeImage;
            }

            command.Orientation = System.Windows.Controls.Orientation.Vertical;
            command.Size = RibbonItemSize.Large;
            command.ShowText = true;
            command.ShowImage = true;
            command.IsCheckable = false;
            command.IsChecked = false;
            m_managedPanels[panelName].Source.Items.Add(command);
        }
    }
}
