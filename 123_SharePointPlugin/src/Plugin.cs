/*
 * Connects a desktop client to a SharePoint site and to Yammer. It signs in to SharePoint by
 * filling a shared cookie container, reads a list that maps products to libraries, and turns
 * library items into nested TreeItem trees; other methods read, search, like and reply to Yammer
 * messages using a bearer access token. Settings come from PluginConfigManager, which Initialize
 * fills, and every SharePoint call goes through one lazily created ClientContext per instance, so
 * loads queue until ExecuteQuery sends them. GetAllProductLibraryMapping caches items that
 * DownloadSharePointIcon reads later, and GetYammerGroupProductMapping sets the group id that
 * getYammerData uses, so call order matters for both pairs. Most failures are logged and become
 * empty, false or null results instead of exceptions.
 */
using System;
using System.Collections.Generic;
using System.Net;
using Microsoft.SharePoint.Client;
using System.Security;
using System.Configuration;
using System.Reflection;
using System.Linq;
using PluginContract;
using Common.Logging;
using System.IO;
using System.Windows;
using System.Threading.Tasks;
using System.Collections.ObjectModel;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SharePointPlugin
{
    public partial class Plugin : IPluginCA
    {
        /// <summary>
        /// One logger is shared by every instance; the methods below log progress at Info level and
        /// caught exceptions at Error level.
        /// </summary>
        private static readonly ILog s_logger = LogManager.GetLogger(typeof(Plugin));
        /// <summary>
        /// Value given to the FedAuth cookie that getCookies builds; it starts empty.
        /// </summary>
        private static string sessionCookie = string.Empty;
        /// <summary>
        /// Value given to the "pt" cookie that getCookies builds; it starts empty.
        /// </summary>
        private static string yamtrackCookie = string.Empty;
        
        /// <summary>
        /// Configuration file of the executing assembly, opened by the constructor;
        /// loginUsingCredentials reads UserName and Password from its AppSettings when no
        /// credentials are passed.
        /// </summary>
        internal static Configuration appConfig;
        public static string iconPath;
        public static string cookieStorePath;

        /// <summary>
        /// Static, so every Plugin instance and both static request helpers share it.
        /// SetCookieContainer and Login replace it with a new container rather than adding to the
        /// old one, which drops cookies from an earlier sign-in. The 2 sets only the initial
        /// capacity.
        /// </summary>
        private static CookieContainer m_cookieContainer = new CookieContainer(2);
        /// <summary>
        /// Backing field for Context; it stays null until Context is first read.
        /// </summary>
        private ClientContext m_context;
        /// <summary>
        /// Created on first access from PluginConfigManager.siteUrl, so Initialize must have set
        /// siteUrl before this runs. After that the same context is reused: changing siteUrl later
        /// has no effect, and Load calls from different methods share one pending batch until an
        /// ExecuteQuery sends it.
        /// </summary>
        public ClientContext Context
        {
            get
            {
                if(m_context == null)
                {
                    m_context = new ClientContext(PluginConfigManager.siteUrl);
                }
                return m_context;
            }
        }
        /// <summary>
        /// Static cache of the mapping list items. GetAllProductLibraryMapping fills it and
        /// DownloadSharePointIcon reads it, so the icon download finds nothing until the mapping
        /// has been fetched.
        /// </summary>
        private static ListItemCollection mappingListItems;

        /// <summary>
        /// Errors are caught and logged, so constructing a Plugin never throws. If opening the
        /// configuration fails, appConfig stays null and PluginDB.Initialize is not called.
        /// </summary>
        public Plugin()
        {
            try
            {
                appConfig = ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location);
                PluginDB.Initialize();
            }
            catch(Exception ex)
            {
                s_logger.Error("Failed in Plugin constructor", ex);
            }
        }

        /// <summary>
        /// Copies the host-supplied key/value pairs into PluginConfigManager, then mirrors the
        /// organisation data and social channel name into instance properties. Context, the Yammer
        /// URLs and the list names all read values set here.
        /// </summary>
        public void Initialize(List<KeyValuePair<string,string>> pluginConfigurations)
        {
            s_logger.Info("============================ SharePoint initialized ================================");
            PluginConfigManager.initConfigData(pluginConfigurations);
            OrgData = PluginConfigManager.orgData;
            OrgSocialChannel = PluginConfigManager.orgSocialChannelName;            
        }

        /// <summary>
        /// Takes the authentication cookies that WebView2Helper extracts for the site URL and loads
        /// them into a new shared container. A null or empty collection returns false without
        /// touching the existing container.
        /// </summary>
        public bool SetCookieContainer()
        {

            try
            {
                s_logger.Info("In SetCookieContainer method of Plugin");
                CookieCollection cookieCollection = WebView2Helper.ExtractAuthCookiesFromUrl(PluginConfigManager.siteUrl, null);
                if (cookieCollection != null && cookieCollection.Count > 0)
                {
                    m_cookieContainer = new CookieContainer();
                    // A collection with no FedAuth cookie gives null here, so ToString throws; the
                    // catch then returns false, and the container has already been replaced by an
                    // empty one.
                    PluginCookie = cookieCollection["FedAuth"].ToString();
                    foreach (Cookie cookie in cookieCollection)
                    {
                        s_logger.Info("SetCookieContainer method: Cookie in cookieCollection: " + cookie?.Name);
                        m_cookieContainer.Add(cookie);
                    }
                }
                else
                {
                    s_logger.Info("cookieCollection is null in SetCookieContainer method of Plugin");
                    return false;
                }
            }
            catch (Exception ex)
            {
                s_logger.Error("Failed in SetCookieContainer method of Plugin", ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Test if cookie is valid
        /// </summary>
        /// <returns></returns>
        public bool TestPluginCookie()
        {
            // Confirms that the stored cookies still authenticate by sending a request through
            // Context. Each call adds one more ExecutingWebRequest handler, and the handler puts
            // the shared container on every request the context sends after that.
            try
            {
                s_logger.Info("In TestPluginCookie method of Plugin");
                
                Context.ExecutingWebRequest += delegate (object sender, WebRequestEventArgs e)
                {
                    e.WebRequestExecutor.WebRequest.CookieContainer = m_cookieContainer;
                };
                // ExecuteQuery sends a request even when nothing is queued, so this works as a
                // plain authentication check against the site.
                Context.ExecuteQuery();
            }
            catch (WebException ex)
            {
                // Only WebException, such as an authentication failure from the server, is caught
                // and turned into false. Any other exception type reaches the caller.
                s_logger.Error("Exception in testCookie method (Relogin will start now)", ex);
                return false;
            }
            
            s_logger.Info("TestCookie done successfully returning true");
            return true;
        }

        /// <summary>
        /// Login and set cookies
        /// </summary>
        /// <returns>boolean</returns>
        public bool Login()
        {
            // Interactive sign-in. It does nothing and returns false while a login window is
            // already open, which stops a second window from stacking on the first.
            try
            {
                if (!DisplayLoginForm.IsLoginWindowOpen())
                {
                    s_logger.Info("In Login method of Plugin");
                    // Returns the cookies of a claims-based sign-in to the site; null means the
                    // sign-in produced nothing and the method returns false.
                    CookieCollection cookieCollection = ClaimClientContext.GetAuthenticatedContext(PluginConfigManager.siteUrl);
                    if (cookieCollection != null)
                    {
                        m_cookieContainer = new CookieContainer();
                        // As in SetCookieContainer, a missing FedAuth cookie throws here and the
                        // catch returns false.
                        PluginCookie = cookieCollection["FedAuth"].ToString();
                        foreach (Cookie cookie in cookieCollection)
                        {
                            m_cookieContainer.Add(cookie);
                        }
                    }
                    else
                        return false;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                s_logger.Error("Login failed in Login method of Plugin", ex);
                return false;
            }

            return true;
        }

        /// <summary>
        ///  Login and get yammer Access Token
        /// </summary>
        public void LoginForYammer()
        {
            // Yammer sign-in. It is skipped and only logged when either the client id or the
            // redirect URL is missing, and also skipped while a login window is open.
            try
            {
                if(string.IsNullOrEmpty(PluginConfigManager.yammerClientID) || string.IsNullOrEmpty(PluginConfigManager.yammerRedirectUrl))
                {
                    s_logger.Info("Yammer clinetID or YammerRedirectUrl is null");
                }
                else if (!DisplayLoginForm.IsLoginWindowOpen())
                {
                    s_logger.Info("In YammerLogin method of Plugin");
                    YammerAuthentication y = new YammerAuthentication();

                    // Construct Yammer Url
                    string yammerWindowUrl = @"https://www.yammer.com/dialog/oauth?client_id=" + PluginConfigManager.yammerClientID + @"&redirect_uri=" + PluginConfigManager.yammerRedirectUrl + @"&response_type=token";

                    // The URL asks for response_type=token, the implicit OAuth flow, so the access
                    // token is delivered to the redirect rather than exchanged from a code.
                    // Whatever y.accessToken holds once Show returns becomes the shared token used
                    // by every Yammer request.
                    y.Show(yammerWindowUrl);
                    PluginConfigManager.accessToken = y.accessToken;
                }
            }
            // catch any Exceptions thrown.
            catch (Exception yammerEx)
            {
                s_logger.Error("Failed in LoginForYammer", yammerEx);
            }
        }

        public void Login(string username, string password)
        {
        }

        /// <summary>
        ///  Login and set cookies (based on credentials)
        /// </summary>
        /// <param name="username"></param>
        /// <param name="password"></param>
        private void loginUsingCredentials(string username, string password)
        {
            // Credential sign-in. Null username or password makes it fall back to both values from
            // the assembly's AppSettings, replacing even a non-null argument.
            try
            {
                if (username == null || password == null)
                {
                    username = appConfig.AppSettings.Settings["UserName"].Value;
                    password = appConfig.AppSettings.Settings["Password"].Value;
                }

                s_logger.Info("In Login method of SharePointPlugin");

                SecureString secureString = new SecureString();
                // Anonymous mode makes the context send no default authentication of its own; the
                // SharePointOnlineCredentials set below handle sign-in instead.
                Context.AuthenticationMode = ClientAuthenticationMode.Anonymous;
                // SharePointOnlineCredentials takes the password only as a SecureString, so the
                // plain string is copied into one character by character.
                foreach (char c in password.ToCharArray()) secureString.AppendChar(c);

                SharePointOnlineCredentials creds = new SharePointOnlineCredentials(username, secureString);
                Uri uri = new Uri(PluginConfigManager.siteUrl);
                // Fetches the authentication cookie for the site URL and keeps it in PluginCookie
                // before the credentials are attached to the context.
                PluginCookie = creds.GetAuthenticationCookie(uri);

                Context.Credentials = creds;
                // This round trip checks that the credentials work; any failure ends in the catch,
                // which only logs it.
                Context.ExecuteQuery();

                s_logger.Info("Successfully Logged in");
                s_logger.Info("Current Session cookie obtained: " + !string.IsNullOrEmpty(PluginCookie));
            }
            catch (Exception ex)
            {
                s_logger.Error("Failed in loginUsingCredentials method of SharePointPlugin", ex);
            }

        }
        /// <summary>
        /// Download SharePoint Icon file when refresh is done
        /// </summary>
        /// <param name="iconPath"></param>
        public bool DownloadSharePointIcon(string iconPath)
        {
            // Result is true only when at least one icon file was written to the given path. This
            // iconPath parameter hides the static field of the same name, so the field is neither
            // read nor changed here.
            bool iconDownloaded = false;
            try
            {
                if (mappingListItems != null)
                {
                    s_logger.Info("In DownloadSharePointIcon method");
                    foreach (ListItem item in mappingListItems)
                    {
                        // Selects list items that have attachments and whose asset-library column
                        // equals "icon" in any letter case. A missing column makes the indexer
                        // throw, and the outer catch ends the whole loop.
                        if (item["Attachments"].ToString().ToLower().Equals("true") && item[PluginConfigManager.assetLibrary].ToString().ToLower().Equals("icon"))
                        {
                            // Attachments of a list item live in a folder named after the item ID.
                            // For example, a fileDirectory value "Lists/Map" and ID 7 give
                            // domainUrl + "Lists/Map/Attachments/7".
                            Folder outputFolder = Context.Web.GetFolderByServerRelativeUrl(
                                PluginConfigManager.domainUrl +
                                item[PluginConfigManager.fileDirectory]?.ToString() + @"/Attachments/" + item["ID"].ToString());
                            Context.Load(outputFolder);
                            Context.Load(outputFolder.Files);
                            Context.ExecuteQuery();

                            if (outputFolder.Files != null && outputFolder.Files.Count >= 1)
                            {
                                // OpenBinaryDirect fetches the file directly from the server, so
                                // anything still queued on the shared context is sent first.
                                if (Context.HasPendingRequest)
                                    Context.ExecuteQuery();
                                // Only the first attachment is used. File.Create overwrites the
                                // target, so when several icon items match, the last one processed
                                // is what remains on disk.
                                FileInformation fileInfo = Microsoft.SharePoint.Client.File.OpenBinaryDirect(Context, outputFolder.Files[0].ServerRelativeUrl);
                                using (var fileStream = System.IO.File.Create(iconPath))
                                {
                                    fileInfo.Stream.CopyTo(fileStream);
                                    iconDownloaded = true;
                                    s_logger.Info("SharePoint icon file created successfully");
                                }
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                s_logger.Error("Failed in DownloadSharePointIcon method", ex);
            }
            return iconDownloaded;
        }

        public List<ProductLibraryMapping> GetAllProductLibraryMapping()
        {
            s_logger.Info("In GetAllProductLibraryMapping method of Plugin");
            // Always returns a list. Items without a usable product value are skipped, and an
            // exception returns whatever mappings were collected before it.
            List<ProductLibraryMapping> mappingList = new List<ProductLibraryMapping>() ;
            try
            {
                List list = Context.Web.Lists.GetByTitle(PluginConfigManager.sharePointListName);
                s_logger.Info("SharePoint List Name : " + PluginConfigManager.sharePointListName);
                CamlQuery query = new CamlQuery();
                // An empty View has no Where clause, so every item of the configured list is
                // requested.
                query.ViewXml = @"<View></View>";
                // The items are stored in the static cache before the query runs, so
                // DownloadSharePointIcon sees this same collection once ExecuteQuery has filled
                // it.
                mappingListItems = list.GetItems(query);
                Context.Load(mappingListItems);
                s_logger.Info("Executing method to get all Product Library Mapping.");
                Context.ExecuteQuery();
                s_logger.Info("AL:Done with Execute method of Product Library Mapping.");

                s_logger.Info("Writing Product Library Mapping data Started..");
                if (mappingListItems != null)
                {
                    s_logger.Info("items returned from mapping table Count : " + mappingListItems.Count.ToString());
                    foreach (ListItem item in mappingListItems)
                    {
                        ProductLibraryMapping mapping = new ProductLibraryMapping();
                        try
                        {
                            // Logs every field name of each item so the configured column names
                            // can be checked against the list. A failure here is caught locally
                            // and does not skip the item.
                            List<string> lstkeys = item.FieldValues.Keys.ToList();
                            foreach(var keyname in lstkeys)
                            {
                                s_logger.Info("Field Key Name for Library Mapping : " + keyname);
                            }                            
                        }
                        catch(Exception e)
                        {
                            s_logger.Error("Error while getting keys of items", e);
                        }
                        // A missing column and a null value both give an empty string, and such
                        // items are left out of the result.
                        string productInfo = item.FieldValues.ContainsKey(PluginConfigManager.bentley_Product)
                                              ? item[PluginConfigManager.bentley_Product] != null
                                                ? item[PluginConfigManager.bentley_Product].ToString()
                                                : ""
                                              : "";
                        s_logger.Info("product returned: " + productInfo);
                        if (!string.IsNullOrEmpty(productInfo))
                        {
                            // The product value is read as "id_name": "1234_Tool" gives ProductID
                            // "1234" and ProductName "Tool", and "1_A_B" gives name "A", because
                            // only the first two parts are used. A value with no underscore throws
                            // at index 1 and the outer catch ends the loop.
                            string[] productArry = productInfo.Split('_');
                            mapping.ProductID = productArry[0];
                            mapping.ProductName = productArry[1];
                            mapping.LibraryName = item.FieldValues.ContainsKey(PluginConfigManager.assetLibrary)
                                                ? item[PluginConfigManager.assetLibrary] != null
                                                  ? item[PluginConfigManager.assetLibrary].ToString()
                                                  : ""
                                                : "";
                            // Every mapping gets the single configured library type, not a
                            // per-item value.
                            mapping.LibraryType = PluginConfigManager.libraryType;

                            s_logger.Info("Product ID :" + mapping.ProductID);
                            s_logger.Info("Product Name :" + mapping.ProductName);
                            s_logger.Info("Asset Library Name :" + mapping.LibraryName);
                            s_logger.Info("Asset Library Type :" + mapping.LibraryType);

                            mappingList.Add(mapping);
                        }
                    }
                }
                else
                {
                    s_logger.Info("Library mapping return null items");
                }
            }
            catch (Exception ex)
            {
                s_logger.Error("Failed to Get Product Library Mapping data.", ex);
            }

            return mappingList;
        }

        public List<YammerGroupProductMapping> GetYammerGroupProductMapping(string productID)
        {
            s_logger.Info("In GetYammerGroupProductMapping method of Plugin");

            // Always returns a list. As a side effect, PluginConfigManager.groupId is set for the
            // matching product, and getYammerData reads that id.
            List<YammerGroupProductMapping> lstyammerGroupProductMapping = new List<YammerGroupProductMapping>();

            try
            {
                // Construct Yammer File Content Url
                string yammerFileContentKrl = @"https://www.yammer.com/api/v1/uploaded_files/" + PluginConfigManager.yammerFileID + @"/download";
                // Downloads a Yammer-hosted file whose text holds the mapping. MakeGetRequest
                // returns an empty string on any failure, which the check below treats as no
                // content.
                string responseFileContent = MakeGetRequest(yammerFileContentKrl, PluginConfigManager.accessToken);

                if (!string.IsNullOrEmpty(responseFileContent))
                {
                    // split response file on  "\n"
                    string[] splitResponseFileContent = responseFileContent.Replace("\r", "").Split('\n');
                    foreach (string responseString in splitResponseFileContent)
                    {
                        try
                        {
                            YammerGroupProductMapping yammerGroupProductMapping = new YammerGroupProductMapping();
                            string tempResponsesString = responseString.Trim();
                            // Each line is read as "id_name,groupId": "1234_Tool, 567" gives
                            // ProductID "1234", ProductName "Tool" and YammerGroupID "567". Lines
                            // with too few parts, such as the empty line after a trailing newline,
                            // throw and are skipped by the inner catch.
                            string[] splitresponseString = tempResponsesString.Split(',');
                            yammerGroupProductMapping.YammerGroupID = splitresponseString[1].Trim();

                            string[] splitresponseItemMapping = splitresponseString[0].Split('_');
                            yammerGroupProductMapping.ProductID = splitresponseItemMapping[0].Trim();
                            yammerGroupProductMapping.ProductName = splitresponseItemMapping[1].Trim();
                            // When several lines share the requested product ID, the last one sets
                            // the group id. If none match, groupId keeps its previous value.
                            if (yammerGroupProductMapping.ProductID.Equals(productID))
                                PluginConfigManager.groupId = yammerGroupProductMapping.YammerGroupID;

                            lstyammerGroupProductMapping.Add(yammerGroupProductMapping);
                        }
                        catch(Exception e)
                        {
                            s_logger.Error("Failed in foreach loop of GetYammerGroupProductMapping", e);
                        }
                    }
                }
                else 
                {
                    s_logger.Info("Yammer file content is null or empty");
                }                
            }
            catch(Exception e)
            {
                s_logger.Error("Failed in GetYammerGroupProductMapping", e);
            }

            return lstyammerGroupProductMapping;
        }

        public Task<ObservableCollection<TreeItem>> GetRootFolderTreeStructure()
        {
            // The collection is created outside the task so that the continuation can return it.
            // It is filled on a worker thread.
            ObservableCollection<TreeItem> treeItems = new ObservableCollection<TreeItem>();
            return Task.Run(() =>
            {
                ListItemCollection items;
                try
                {
                    s_logger.Info("In GetAllProductLibraryMapping method of Plugin");
                    // Items qualify when either column is set. With these two fields the loop
                    // gives "<Or><IsNotNull>first</IsNotNull><IsNotNull>second</IsNotNull></Or>":
                    // "<Or>" is put in front for every field except the last, and the for loop
                    // adds one "</Or>" per field minus one.
                    string[] fields = new string[] { PluginConfigManager.assetLibrary, PluginConfigManager.bentley_Product };
                    CamlQuery query = new CamlQuery();
                    string quries = string.Empty;
                    foreach (string field in fields)
                    {
                        quries += "<IsNotNull><FieldRef Name='" + field + "'/></IsNotNull>";
                        if (field != fields[fields.Length - 1])
                        {
                            quries = "<Or>" + quries;
                        }
                    }
                    for (int i = 0; i <= (fields.Length - 2); i++)
                    {
                        quries += "</Or>";
                    }

                    query.ViewXml = "<View><Query><Where>" + quries + "</Where></Query></View>";

                    List list = Context.Web.Lists.GetByTitle(PluginConfigManager.sharePointListName);

                    items = list.GetItems(query);

                    Context.Load(items);
                    Context.ExecuteQuery();

                    foreach (ListItem item in items)
                    {
                        // Each returned item must have both columns; a null in either makes
                        // ToString throw, and the catch stops adding the remaining items.
                        s_logger.Info("Library mapping :" + item[fields[0]].ToString() + " : " + item[fields[1]].ToString());
                        TreeItem treeData = new TreeItem();
                        treeData.Title = item[PluginConfigManager.bentley_Product].ToString();
                        treeData.Url = item[PluginConfigManager.assetLibrary].ToString();
                        treeItems.Add(treeData);
                    }

                    s_logger.Info("Executing method to get all Product Library Mapping.");

                    Context.ExecuteQuery();

                    s_logger.Info("Done with Execute method of Product Library Mapping.");
                }
                catch (Exception ex)
                {
                    s_logger.Error("failed to Get Product Library Mapping data.", ex);
                }
            }).ContinueWith(t => treeItems);
        }
        
        /// <summary>
        /// For get Cookies
        /// </summary>
        /// <returns></returns>
        public CookieCollection getCookies()
        {
            // Builds a new collection from the two static cookie values each time it is called.
            // Nothing here reads the shared container.
            CookieCollection cookieCollection = new System.Net.CookieCollection();

            try
            {
                s_logger.Debug("In getCookies method of Plugin for SharePoint");
                Cookie cookieSession = new Cookie("FedAuth", sessionCookie);
                Cookie cookieYamtrack = new Cookie("pt", yamtrackCookie);
                cookieCollection.Add(cookieSession);
                cookieCollection.Add(cookieYamtrack);
                s_logger.Debug("Another temp method in getCookies method of Plugin " + cookieSession.Name + cookieYamtrack.Name);
                s_logger.Debug("Another temp2 method in getCookies method of Plugin " + cookieCollection.ToString());
            }
            catch (Exception ex)
            {
                s_logger.Error("getCookies method Failed", ex);
            }

            return cookieCollection;
        }

        /// <summary>
        /// Chooses the document-library or asset-library lookup by comparing the configured type
        /// string with the enum names. Any other value returns null rather than an empty list.
        /// </summary>
        public List<CAProperties> GetRootFolderList(string libraryName, string generation, string releaseLabel)
        {
            s_logger.Info("In GetRootFolderList method of Plugin");
            if(PluginConfigManager.libraryType.Equals(LibraryTypes.DocumentLibrary.ToString()))
                return GetDocumentLibraryRootFoldersList(libraryName, generation, releaseLabel);
            else if(PluginConfigManager.libraryType.Equals(LibraryTypes.AssetLibrary.ToString()))
                return GetAssetLibraryRootFoldersList(libraryName, generation, releaseLabel);
            else
                return null;
        }

        /// <summary>
        /// This overload always uses the asset-library lookup, whatever library type is configured.
        /// </summary>
        public List<CAProperties> GetRootFolderList(string libraryName)
        {
            s_logger.Info("In GetRootFolderList method of Plugin for Library "+ libraryName);
            return GetAssetLibraryRootFoldersList(libraryName);
        }
        
        /// <summary>
        /// Turns a product release label into the label used in SharePoint. For the first
        /// recognised generation, a label containing "Base" gives "Base" and "X 4" gives "SS4"; for
        /// the second, "X 4" gives "Update 4". Any other generation, or a null or empty label,
        /// gives an empty string.
        /// </summary>
        private string getSharePointReleaseLabel(string generation, string productReleaseLabel)
        {
            string releaseLabel = string.Empty;
            try
            {
                if(!string.IsNullOrEmpty(productReleaseLabel))
                {
                    // A null generation throws here, and the catch returns the empty label.
                    if (generation.Equals("V8i"))
                    {
                        if (productReleaseLabel.Contains("Base"))
                            releaseLabel = "Base";
                        else
                            releaseLabel = "SS" + productReleaseLabel.Split(' ')[1];
                    }
                    else if(generation.Equals("CONNECT Edition"))
                    {
                        if (productReleaseLabel.Contains("Base"))
                            releaseLabel = "Base";
                        else
                            releaseLabel = "Update " + productReleaseLabel.Split(' ')[1];
                    }
                }                               
            }
            catch(Exception e)
            {
                s_logger.Error("Failed in getSharePointReleaseLabel method of plugin", e);
            }

            s_logger.Info("In GetSharePointReleaseLabel method of Plugin and generated releaseLabel is:" + releaseLabel);
            

            return releaseLabel;
        }
        
        public List<string> getProductFolder(string productId)
        {
            List<string> fileList = new List<string>();

            try
            {
                CamlQuery query = new CamlQuery();
                // The product id is escaped with SecurityElement.Escape so that characters such as
                // < or & cannot break the CAML XML. The value is compared as a Number against the
                // configured product id column.
                query.ViewXml = @"<View><Query><Where><Eq><FieldRef Name='" + PluginConfigManager.fieldProductId
                                + "'/><Value Type='Number'>" + SecurityElement.Escape(productId) + "</Value></Eq></Where></Query></View>";

                // Searches the list titled "Documents", not the configured mapping list.
                List list = Context.Web.Lists.GetByTitle("Documents");
                ListItemCollection items = list.GetItems(query);

                Context.Load(items);
                Context.ExecuteQuery();

                foreach (var item in items)
                {
                    // Collects the configured relative-URL column of each match; a null value
                    // throws and the catch returns the URLs gathered so far.
                    fileList.Add(item[PluginConfigManager.relativeUrl].ToString());
                }
            }
            catch (Exception ex)
            {
                s_logger.Error("Failed to get Product folder", ex);
            }

            return fileList;
        }

        /// <summary>
        /// Same choice as GetRootFolderList, made on the configured library type string; an unknown
        /// type returns null.
        /// </summary>
        public List<CAProperties> GetModulesList(string libraryName, string serverRelativeUrl, string rootFolderId)
        {
            s_logger.Info("In GetModulesList method of Plugin");
            if (PluginConfigManager.libraryType.Equals(LibraryTypes.DocumentLibrary.ToString()))
                return GetDocumentLibraryModulesList(libraryName, serverRelativeUrl, rootFolderId);
            else if (PluginConfigManager.libraryType.Equals(LibraryTypes.AssetLibrary.ToString()))
                return GetAssetLibraryModulesList(libraryName, serverRelativeUrl, rootFolderId);
            else
                return null;
        }

        /// <summary>
        /// Chooses the tree builder by library type. An unknown type, or any exception, returns an
        /// empty list, never null.
        /// </summary>
        public List<TreeItem> getFolderData(Window ownerWindow, string libraryName, string title, string serverRelativeUrl, string rootFolderId)
        {
            List<TreeItem> lstTreeItem = new List<TreeItem>();
            try
            {
                if(PluginConfigManager.libraryType.Equals(LibraryTypes.DocumentLibrary.ToString()))
                    lstTreeItem = getDLFolderData(ownerWindow, libraryName, title, serverRelativeUrl, rootFolderId);
                else if(PluginConfigManager.libraryType.Equals(LibraryTypes.AssetLibrary.ToString()))
                    lstTreeItem = getALFolderData(ownerWindow, libraryName, title, serverRelativeUrl, rootFolderId);
            }
            catch (Exception e)
            {
                s_logger.Error("Failed in getFolderData", e);
            }

            return lstTreeItem;
        }

        /// <summary>
        /// Thin wrapper that turns exceptions from the document-library builder into an empty list.
        /// </summary>
        private List<TreeItem> getDLFolderData(Window ownerWindow, string libraryName, string title, string serverRelativeUrl, string rootFolderId)
        {
            List<TreeItem> lstTreeItem = new List<TreeItem>();
            try
            {
                lstTreeItem = createDLTreeViewAsync(serverRelativeUrl, libraryName, rootFolderId);
            }
            catch (Exception ex)
            {
                s_logger.Error("Failed in getDLFolderData", ex);
            }
            return lstTreeItem;
        }
        /// <summary>
        /// Thin wrapper that turns exceptions from the asset-library builder into an empty list.
        /// </summary>
        private List<TreeItem> getALFolderData(Window ownerWindow, string libraryName, string title, string serverRelativeUrl, string rootFolderId)
        {
            List<TreeItem> lstTreeItem = new List<TreeItem>();

            try
            {
                lstTreeItem = createALTreeViewAsync(serverRelativeUrl, libraryName, rootFolderId);
            }
            catch(Exception e)
            {
                s_logger.Error("Failed in getALFolderData", e);
            }            

            return lstTreeItem;
        }

        /// <summary>
        /// Create Asset Library Folder Tree View based on ServerRelativeUrl and RootFolderId
        /// </summary> 
        private async Task<ObservableCollection<TreeItem>> GetTreeStructure(string serverRelativeUrl, string rootFolderId)
        {
            // Returns top-level folders only: FSObjType 1 selects folders, and
            // FolderServerRelativeUrl limits the query to that folder without recursing into it.
            // The list title is fixed in the query rather than taken from configuration.
            ObservableCollection<TreeItem> treeItems = new ObservableCollection<TreeItem>();
            await Task.Run(() =>
            {
                s_logger.Info("In GetTreeStructure");
                try
                {
                    CamlQuery query = new CamlQuery();
                    query.ViewXml = "<View><Query><Where><Eq><FieldRef Name='FSObjType'/><Value Type='Integer'>1</Value></Eq></Where></Query></View>";
                    query.FolderServerRelativeUrl = serverRelativeUrl;
                    List list = Context.Web.Lists.GetByTitle("MicroStationAssetLibrary");
                    ListItemCollection items = list.GetItems(query);

                    Context.Load(items);
                    Context.ExecuteQuery();

                    foreach (ListItem item in items)
                    {
                        s_logger.Info("File Type: " + item.FileSystemObjectType.ToString());
                        TreeItem treeData = new TreeItem();
                        // Uses the configured title column and falls back to the file leaf name
                        // when the title is null.
                        treeData.Title = item[PluginConfigManager.title] != null
                                                                ? item[PluginConfigManager.title].ToString()
                                                                : item[PluginConfigManager.fileLeafRef].ToString();
                        s_logger.Info("File Name: " + treeData.Title);
                        treeData.UniqueId = item[PluginConfigManager.uniqueId] != null
                                                                ? item[PluginConfigManager.uniqueId].ToString()
                                                                : null;
                        s_logger.Info("Unique ID: " + treeData.UniqueId);
                        treeData.Description = item[PluginConfigManager.moduleDescription] != null
                                                                ? item[PluginConfigManager.moduleDescription].ToString()
                                                                : null;
                        s_logger.Info("Description : " + treeData.Description);

                        treeItems.Add(treeData);
                    }
                }
                catch (Exception ex)
                {
                    s_logger.Error("Failed in GetTreeStructure", ex);
                }
            });
            return treeItems;
        }

        /// <summary>
        /// Runs synchronously despite its name. It reads every item below serverRelativeUrl, turns
        /// supported files, links and folders into flat TreeItems, reorders them and rearranges
        /// video entries, and then nests them under rootFolderId.
        /// </summary>
        public List<TreeItem> createALTreeViewAsync(string serverRelativeUrl, string libraryName, string rootFolderId)
        {
            List<TreeItem> lstTreeItem = new List<TreeItem>();

            s_logger.Info("In CreateTreeView method of plugin");
            s_logger.Info("ServerRelativeUrl: " + serverRelativeUrl);
            s_logger.Info("Root Folder Id: " + rootFolderId);
           
            try
            {
                List<TreeItem> treeItems = new List<TreeItem>();
                CamlQuery query = new CamlQuery();
                
                // RecursiveAll returns files and folders at every depth below the folder, ordered
                // by ascending item ID.
                query.ViewXml = @"<View Scope='RecursiveAll'><OrderBy><FieldRef Name='ID' Ascending='TRUE'/></OrderBy></View>";
                query.FolderServerRelativeUrl = serverRelativeUrl;
                List list = Context.Web.Lists.GetByTitle(libraryName);
                ListItemCollection items = list.GetItems(query);

                Context.Load(items);
                Context.ExecuteQuery();

                s_logger.Info("Done with Execute method of getFolderData");

                s_logger.Info("Writing Folder data Started..");

                foreach (ListItem item in items)
                {
                    string fileName = item[PluginConfigManager.title] != null 
                                        ? item[PluginConfigManager.title].ToString()
                                        : item[PluginConfigManager.fileLeafRef].ToString();
                    string fileType = item[PluginConfigManager.fileType] != null
                                        ? item[PluginConfigManager.fileType].ToString()
                                        : string.Empty;

                    // Items with these two titles are left out of the tree entirely.
                    if(fileName == "Additional Content" || fileName == "Preview Images")
                    {
                        continue;
                    }

                    s_logger.Info("File Name: " + fileName);
                    s_logger.Info("File System Type: " + item.FileSystemObjectType.ToString());

                    TreeItem treeData = new TreeItem();
                    treeData.Title = fileName;
                    // Only files that have both a relative URL and a directory get a type and URL
                    // here. Folders get type "folder", and other items keep whatever Type the
                    // TreeItem starts with.
                    if (item.FileSystemObjectType.ToString() == "File" && item[PluginConfigManager.relativeUrl] != null
                                                                    && item[PluginConfigManager.fileDirectory] != null)
                    {
                        treeData.Type = item.FieldValues.ContainsKey(PluginConfigManager.fileType)
                                          ? item[PluginConfigManager.fileType] != null
                                            ? item[PluginConfigManager.fileType].ToString()
                                            : "file"
                                          : "file";

                        s_logger.Info("File Type: " + treeData.Type);

                        // The URL depends on the type: supported document types open through the
                        // server redirect URL, supported video types use domainUrl plus the file's
                        // relative path, "url" items take their link from MetaInfo, and any other
                        // file type is skipped.
                        if (PluginConfigManager.SharePointSupportedDoc.Any(i => i.Equals(treeData.Type)))
                            treeData.Url = item.FieldValues.ContainsKey(PluginConfigManager.serverRedirectUrl) ? item[PluginConfigManager.serverRedirectUrl].ToString() : "";
                        else if (PluginConfigManager.SharePointSupportedVideo.Any(i => i.Equals(treeData.Type)))
                            treeData.Url = PluginConfigManager.domainUrl + (item.FieldValues.ContainsKey(PluginConfigManager.relativeUrl) ? item[PluginConfigManager.relativeUrl].ToString() : "");
                        else if (treeData.Type == "url")
                        {
                            string hyperlink = item.FieldValues.ContainsKey("MetaInfo") ? item["MetaInfo"] != null ? item["MetaInfo"].ToString() : "" : "";
                            // MetaInfo holds one property per line. The line containing
                            // "vti_shortcuturl" carries the link after its first '|', so a line
                            // "key|value" yields "value". Items without that line are skipped.
                            string[] urlArry = hyperlink.Split(new[] { "\n", "\r" }, StringSplitOptions.None);
                            if(urlArry != null)
                            {
                                var url = urlArry.ToList().Find(item1 => item1.Contains("vti_shortcuturl"));
                                if (!string.IsNullOrEmpty(url))
                                {
                                    hyperlink = url.Split('|')[1].ToString();
                                }
                                else
                                {
                                    s_logger.Info("Hyperlink: skipped");
                                    continue;
                                }
                            }
                            
                            treeData.Url = hyperlink;
                        }
                        else
                        {
                            continue;
                        }
                        // The data object gets a copy of the URL; this is set only for files that
                        // were not skipped.
                        treeData.data.Url = treeData.Url;
                        s_logger.Info("File Url: " + treeData.Url);
                    }
                    else if(item.FileSystemObjectType.ToString() == "Folder")
                        treeData.Type = "folder";

                    treeData.UniqueId = item[PluginConfigManager.uniqueId] != null
                                            ? item[PluginConfigManager.uniqueId].ToString()
                                            : null;

                    // A missing, null or empty sort order becomes "999", which places such items
                    // after any smaller value in the numeric sort below.
                    treeData.SortOrder = item.FieldValues.ContainsKey(PluginConfigManager.sortOrder)
                                         ? (item[PluginConfigManager.sortOrder] != null && !string.IsNullOrEmpty(item[PluginConfigManager.sortOrder].ToString()))
                                           ? item[PluginConfigManager.sortOrder].ToString()
                                           : "999"
                                         : "999";

                    s_logger.Info("Unique ID: " + treeData.UniqueId);

                    treeData.Description = item[PluginConfigManager.moduleDescription] != null
                                            ? item[PluginConfigManager.moduleDescription].ToString()
                                            : string.Empty;

                    treeData.data.Description = treeData.Description;

                    s_logger.Info("Description : " + treeData.Description);

                    treeData.ParentLink = serverRelativeUrl;
                    s_logger.Info("ParentLink: " + treeData.ParentLink);
                    // Library Name
                    treeData.LibraryName = libraryName;
                    s_logger.Info("LibraryName: " + treeData.LibraryName);

                    // Parent ids are lower-cased and stripped of braces, so "{ABC-1}" becomes
                    // "abc-1". FillTreeRecursively compares them with rootFolderId and with
                    // UniqueId by exact string equality, so those values must be in the same form.
                    string parentUniqueId = item[PluginConfigManager.parentUniqueId] != null ? item[PluginConfigManager.parentUniqueId].ToString().ToLower() : "";
                    treeData.ParentUniqueId = parentUniqueId.Trim('{').Trim('}');

                    s_logger.Info("Parent Unique Id: " + parentUniqueId);
                    parentUniqueId = parentUniqueId.Replace("{", string.Empty).Replace("}", string.Empty);
                    s_logger.Info("Searching for Parent.");

                    treeItems.Add(treeData);
                }

                if (treeItems != null && treeItems.Count > 0)
                {
                    // Sort values are parsed as float, so "2" comes before "10", and every
                    // SortOrder must parse or the catch ends the build. The sort happens before
                    // nesting, so siblings keep this order in the finished tree.
                    treeItems.Sort((a, b) => float.Parse(a.SortOrder).CompareTo(float.Parse(b.SortOrder)));
                    var removeitems = new List<string>();                    
                    // Each mp4 or wmv item whose parent is in the list is moved up to its
                    // grandparent, and the parent is marked for removal. When anything was marked,
                    // the marked parents and every wmv item are then removed, which leaves mp4
                    // entries in their place.
                    foreach (var mp4item in treeItems.FindAll(f => f.Type.Equals("mp4") || f.Type.Equals("wmv")))
                    {
                        var vTile = treeItems.Find(i => i.UniqueId == mp4item.ParentUniqueId);
                        if (vTile == null)
                            continue;
                        removeitems.Add(vTile.UniqueId);
                        mp4item.ParentUniqueId = vTile.ParentUniqueId;
                    }
                    if(removeitems.Count > 0)
                        treeItems.RemoveAll(t => removeitems.Contains(t.UniqueId) || t.Type.Equals("wmv"));

                    // Nesting starts from the items whose parent id equals rootFolderId; items
                    // that are not reachable from it are left out.
                    lstTreeItem = FillTreeRecursively(treeItems, rootFolderId);
                }
            }
            catch (Exception ex)
            {
                s_logger.Error("In getFolderData of SharePointPlugin : Failed to Get Folder Data.", ex);
            }

            return lstTreeItem;
        }

        /// <summary>
        /// recursively create and fill the TreeItems to have Treeview
        /// </summary> 
        public static List<TreeItem> FillTreeRecursively(List<TreeItem> treeItems, string rootFolderId)
        {

            // Builds one level of the tree by choosing items whose ParentUniqueId equals the given
            // id, copying each one and filling its children by recursing on its UniqueId. For
            // example, A with parent "r" and B with parent A give [A{children:[B]}] for root "r".
            // Each level scans the whole flat list again.
            List<TreeItem> children = new List<TreeItem>();
            foreach (TreeItem child in treeItems.Where(x => x.ParentUniqueId.Equals(rootFolderId)))
            {
                children.Add(new TreeItem(){Title = child.Title, Url = child.Url, data = child.data, Type = child.Type, UniqueId = child.UniqueId, SortOrder = child.SortOrder,
                Description = child.Description, ParentLink = child.ParentLink, LibraryName = child.LibraryName, ParentUniqueId = child.ParentUniqueId,
                children = FillTreeRecursively(treeItems, child.UniqueId) });
            }
            return children;
        }

        /// <summary>
        /// Create Root Folder Tree View based on ServerRelativeUrl and RootFolderId
        /// </summary> 
        public List<TreeItem> createDLTreeViewAsync(string serverRelativeUrl, string libraryName, string rootFolderId)
        {
            // Runs synchronously. It builds the document-library tree in a single pass, placing
            // each item while reading it: top-level items are those whose parent is rootFolderId,
            // and every other item is attached under a node already in the tree.
            List<TreeItem> lstTreeItem = new List<TreeItem>();

            s_logger.Info("In CreateTreeView method of plugin");
            s_logger.Info("ServerRelativeUrl: " + serverRelativeUrl);
            s_logger.Info("Root Folder Id: " + rootFolderId);

            try
            {
                CamlQuery query = new CamlQuery();

                // Ascending ID order usually means a folder is read before the items inside it. An
                // item whose parent has not been placed yet finds no parent and is dropped.
                query.ViewXml = @"<View Scope='RecursiveAll'><OrderBy><FieldRef Name='ID' Ascending='TRUE'/></OrderBy></View>";
                query.FolderServerRelativeUrl = serverRelativeUrl;
                List list = Context.Web.Lists.GetByTitle(libraryName);
                ListItemCollection items = list.GetItems(query);

                Context.Load(items);
                Context.ExecuteQuery();

                s_logger.Info("Done with Execute method of getFolderData");

                s_logger.Info("Writing Folder data Started..");
                                
                foreach (ListItem item in items)
                {
                    s_logger.Info("File Type: " + item.FileSystemObjectType.ToString());

                    TreeItem treeData = new TreeItem();
                    treeData.Title = item[PluginConfigManager.title] != null
                                        ? item[PluginConfigManager.title].ToString()
                                        : item[PluginConfigManager.fileLeafRef].ToString();
                    s_logger.Info("File Name: " + treeData.Title);

                    if (item.FileSystemObjectType.ToString() == "File" && item[PluginConfigManager.relativeUrl] != null
                                                                    && item[PluginConfigManager.fileDirectory] != null)
                    {
                        // Files get domainUrl plus their relative path as their URL and the
                        // configured file type, or "file" when the type is missing.
                        treeData.Url = PluginConfigManager.domainUrl + (item.FieldValues.ContainsKey(PluginConfigManager.relativeUrl) ? item[PluginConfigManager.relativeUrl].ToString() : "");
                        s_logger.Info("File Url: " + treeData.Url);
                        treeData.Type = item.FieldValues.ContainsKey(PluginConfigManager.fileType)
                                        ? item[PluginConfigManager.fileType] != null
                                            ? item[PluginConfigManager.fileType].ToString()
                                            : "file"
                                        : "file";
                    }
                    else if (item.FileSystemObjectType.ToString() == "Folder")
                        treeData.Type = "folder";

                    treeData.UniqueId = item[PluginConfigManager.uniqueId] != null
                                            ? item[PluginConfigManager.uniqueId].ToString()
                                            : null;

                    s_logger.Info("Unique ID: " + treeData.UniqueId);

                    treeData.Description = item[PluginConfigManager.moduleDescription] != null
                                            ? item[PluginConfigManager.moduleDescription].ToString()
                                            : null;

                    s_logger.Info("Description : " + treeData.Description);



                    // Same normalisation as the asset-library tree: lower case, no braces.
                    // rootFolderId must use that form to match.
                    string parentUniqueId = item[PluginConfigManager.parentUniqueId] != null ? item[PluginConfigManager.parentUniqueId].ToString().ToLower() : "";
                    parentUniqueId = parentUniqueId.Replace("{", string.Empty).Replace("}", string.Empty);
                    treeData.ParentUniqueId = parentUniqueId;

                    s_logger.Info("Parent Unique Id: " + parentUniqueId);
                    s_logger.Info("Searching for Parent.");

                    if (rootFolderId.Equals(parentUniqueId))
                    {
                        lstTreeItem.Add(treeData);
                    }
                    else
                    {
                        // Checks each top-level item directly and then searches its subtree. The
                        // item goes under the first match, and the break stops the search after it
                        // is placed.
                        foreach (TreeItem parentData in lstTreeItem)
                        {

                            if (parentData.UniqueId.Equals(parentUniqueId))
                            {
                                parentData.children.Add(treeData);
                                break;
                            }

                            s_logger.Info("Calling searchForParent method.");

                            TreeItem searchedParentItem = searchForParent(parentData, parentUniqueId);

                            if (searchedParentItem == null)
                                continue;

                            searchedParentItem.children.Add(treeData);
                            s_logger.Info("Item Successfully added to Tree Structure");

                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                s_logger.Error("In getFolderData of SharePointPlugin : Failed to Get Folder Data.", ex);
            }

            return lstTreeItem;
        }
  
        /// <summary>
        /// Search parent for child in Tree Structure
        /// </summary>
         public TreeItem searchForParent (TreeItem parentData, string parentId)
        {
            // Depth-first search of parentData's descendants for the node whose UniqueId equals
            // parentId; parentData itself is not compared. The first match in child order is
            // returned, and null means none was found.
            TreeItem searchedParentItem = null;

            if (parentData != null)
            {
                foreach (TreeItem categoryData in parentData.children)
                {
                    if (categoryData.UniqueId == parentId)
                        return categoryData;

                    // Leaf nodes cannot contain the target, so the recursion is skipped for them.
                    if (categoryData.children.Count == 0)
                        continue;

                    searchedParentItem = searchForParent(categoryData, parentId);

                    if (searchedParentItem != null)
                        break;
                }
            }

            return searchedParentItem;
        }

        /// <summary>
        ///  Fetch all the Yammer data 
        /// </summary>
        public List<CAProperties> GetCompletePost(string messageId)
        {
            // Collects every message of one Yammer thread, newest page first. It follows paging
            // until older_available is false, then turns each message into CAProperties using the
            // sender data from the references part of the response.
            List<CAProperties> lstPostDetails = new List<CAProperties>();
            List<Message> messages = new List<Message>();
            References reference = new References();
            try
            {
                s_logger.Info("In GetCompletePost method of Yammer.");
                string currentUserId = MakeGetRequest("https://www.yammer.com/api/v1/users/current.json", PluginConfigManager.accessToken);
                // An empty response falls back to a blank user, so IsLiked below compares against
                // the blank user's id.
                YammerUser user = currentUserId != string.Empty ? SerializedJson<YammerUser>.GetInstanceFromJson(currentUserId) : new YammerUser();

                string responseStr = string.Empty;
                // GetMessageThead
                string url = "https://www.yammer.com/api/v1/messages/in_thread/" + messageId + ".json";
                responseStr = MakeGetRequest(url, PluginConfigManager.accessToken);
                // The same response is read twice, once as RootObject for the messages and meta,
                // and once as References for the user records.
                RootObject rootObj = JsonConvert.DeserializeObject<RootObject>(responseStr);
                List<Message> messageList = rootObj.messages;
                References objReference = JsonConvert.DeserializeObject<References>(responseStr);
                RootObject root = JsonConvert.DeserializeObject<RootObject>(responseStr);
                Meta objMeta = root.meta;
                if (messageList != null)
                {
                    messages.AddRange(messageList);
                    reference.references.AddRange(objReference.references);
                    while (objMeta != null && objMeta.older_available == true)
                    {
                        responseStr = string.Empty;
                        // Paging asks for messages older than the last one collected; each page is
                        // appended, so the list stays in the order the API returns.
                        string pagedUrl = url + "?older_than=" + messages.Last().id;
                        responseStr = MakeGetRequest(pagedUrl, PluginConfigManager.accessToken);
                        RootObject rootPagingObj = responseStr != string.Empty ? JsonConvert.DeserializeObject<RootObject>(responseStr) : null;
                        messageList = rootPagingObj != null ? rootPagingObj.messages : null;
                        objReference = responseStr != string.Empty ? JsonConvert.DeserializeObject<References>(responseStr) : null;
                        root = JsonConvert.DeserializeObject<RootObject>(responseStr);
                        objMeta = root.meta;
                        messages.AddRange(messageList);
                        reference.references.AddRange(objReference.references);
                    }
                }
                if (messages != null)
                {
                    foreach (Message yammerMessage in messages)
                    {
                        CAProperties cAProperties = new CAProperties();
                        cAProperties.NotifiedUsers = new List<string>();

                        // The author record is the reference whose id equals the sender id. When
                        // none matches, FirstOrDefault gives null and reading full_name throws,
                        // which the outer catch turns into the results gathered so far.
                        Reference referenceContent = reference != null ? reference.references.Where(i => i.id.Equals(yammerMessage.sender_id)).FirstOrDefault() : new Reference();
                        cAProperties.Author = referenceContent.full_name;
                        cAProperties.MugshotUrl = referenceContent.mugshot_url;
                        cAProperties.LikedBy = yammerMessage.liked_by.count;
                        // True when the current user's id appears among the message's likers.
                        cAProperties.IsLiked = (yammerMessage.liked_by.names.Where(i => i.user_id.Equals(user.userId)).FirstOrDefault() != null) ? true : false;
                        cAProperties.RepliedToID = yammerMessage.replied_to_id;
                        cAProperties.SenderID = yammerMessage.sender_id;
                        cAProperties.GroupName = string.Empty;
                        cAProperties.NotifiedUsers = yammerMessage.notified_user_ids;
                        cAProperties.Description = yammerMessage.body.plain;
                        cAProperties.Created = yammerMessage.created_at;
                        cAProperties.Url = yammerMessage.web_url;
                        cAProperties.MessageID = yammerMessage.id;
                        cAProperties.ThreadId = yammerMessage.thread_id;
                        lstPostDetails.Add(cAProperties);
                    }
                }

            }
            catch (Exception e)
            {
                s_logger.Error("Failed in GetCompletePost of Plugin", e);
            }

            return lstPostDetails;
        }

        /// <summary>
        /// Liking Yammer Post
        /// </summary>
        /// <param name="messageId"></param>
        public string LikeYammerPost(string messageId)
        {
            // Returns the HTTP status name from the POST, or an empty string when the request
            // fails. The request body is "{}" because the message id is sent in the query string.
            string likeResponseStatus = string.Empty;
            try
            {
                string url = @"https://www.yammer.com/api/v1/messages/liked_by/current.json?message_id=" + messageId;
                likeResponseStatus = MakePostRequest("POST", url, "like", "", messageId, PluginConfigManager.accessToken);

            }
            catch (Exception e)
            {
                s_logger.Error("Failed in LikeYammerPost method of Plugin", e);
            }

            return likeResponseStatus;
        }

        /// <summary>
        /// Unliking Yammer Post
        /// </summary>
        /// <param name="messageId"></param>
        public string UnlikeYammerPost(string messageId)
        {
            // Uses the same endpoint as LikeYammerPost with DELETE to remove the current user's
            // like; an empty string means failure.
            string unlikeResponseStatus = string.Empty;
            try
            {
                string url = @"https://www.yammer.com/api/v1/messages/liked_by/current.json?message_id=" + messageId;
                unlikeResponseStatus = MakePostRequest("DELETE", url, "unlike", "", messageId, PluginConfigManager.accessToken);


            }
            catch (Exception e)
            {
                s_logger.Error("Failed in UnlikeYammerPost method of Plugin", e);
            }

            return unlikeResponseStatus;
        }

        /// <summary>
        /// Reply to any Yammer Post
        /// </summary>
        /// <param name="messageId"></param>
        public string ReplyYammerPost(string messageId, string body)
        {
            // Posts a reply to messages.json; MakePostRequest puts the body and the message id
            // into the JSON payload.
            string replyResponseStatus = string.Empty;
            try
            {
                string url = @"https://www.yammer.com/api/v1/messages.json";
                replyResponseStatus = MakePostRequest("POST", url, "reply", body, messageId, PluginConfigManager.accessToken);

            }
            catch (Exception e)
            {
                s_logger.Error("Failed in ReplyYammerPost method of Plugin", e);
            }

            return replyResponseStatus;
        }

        /// <summary>
        /// Get All Yammer Data from Group Mentioned in Config File
        /// </summary>
        public List<CAProperties> getYammerData()
        {
            // Reads up to 40 threaded messages from the group in PluginConfigManager.groupId. With
            // no access token it only logs and returns an empty list.
            List<CAProperties> lstSocialData = new List<CAProperties>();
            try
            {
                string url = @"https://www.yammer.com/api/v1/messages/in_group/";
                string responseStr = string.Empty;
                bool bAccessTokenAssigned = true;
                if (!string.IsNullOrEmpty(PluginConfigManager.accessToken))
                {
                    if (bAccessTokenAssigned)
                    {
                        url = url + PluginConfigManager.groupId;
                        responseStr = MakeGetRequest(url + ".json?threaded=true&limit=40", PluginConfigManager.accessToken);
                        RootObject rootObj = JsonConvert.DeserializeObject<RootObject>(responseStr);
                        List<Message> syndicationMessage = rootObj.messages;

                        if (syndicationMessage != null)
                        {
                            // The group name is looked up once and reused for every message.
                            string groupName = GetYammerGroupNameById(PluginConfigManager.groupId);
                            foreach (Message item in syndicationMessage)
                            {
                                CAProperties item_syndic = new CAProperties();
                                item_syndic.NotifiedUsers = new List<string>();
                                // Each author and each notified user costs a separate user
                                // request, so one message with three notified users makes four
                                // calls.
                                string authorName = getAuthorById(item.sender_id.ToString());
                                item_syndic.Title = authorName;
                                if (item.notified_user_ids.Count() > 0)
                                {
                                    foreach (var item1 in item.notified_user_ids)
                                    {
                                        item_syndic.NotifiedUsers.Add(getAuthorById(item1.ToString()));
                                    }
                                    // Title examples: author "A" with one notified user "B" gives
                                    // "A => B"; with "B", "C" and "D" it gives "A => B and 2
                                    // more".
                                    if (item_syndic.NotifiedUsers.Count() == 1)
                                        item_syndic.Title = item_syndic.Title + " => " + item_syndic.NotifiedUsers[0];
                                    else
                                        item_syndic.Title = item_syndic.Title + " => " + item_syndic.NotifiedUsers[0] + " and " + (item_syndic.NotifiedUsers.Count() - 1).ToString() + " more";
                                }

                                item_syndic.GroupName = groupName;
                                item_syndic.Description = item.body.plain;
                                item_syndic.Author = string.Empty;
                                item_syndic.Created = item.created_at;
                                item_syndic.Url = item.web_url;
                                item_syndic.MessageID = item.id.ToString();
                                lstSocialData.Add(item_syndic);
                            }
                        }

                    }

                }
                else
                {
                    s_logger.Info("Yammer Access token is empty or null");
                }

            }
            catch (Exception e)
            {
                s_logger.Error("Failed in getYammerData of Plugin", e);
            }

            return lstSocialData;
        }

        /// <summary>
        /// Returns the user's full_name, or an empty string when the request or the parse fails. An
        /// empty response makes JObject.Parse throw, and the catch handles it.
        /// </summary>
        private string getAuthorById(string senderId)
        {
            string authorName = string.Empty;
            try
            {
                string responceStr = string.Empty;
                string url = @"https://www.yammer.com/api/v1/users/" + senderId + ".json";
                responceStr = MakeGetRequest(url, PluginConfigManager.accessToken);
                var j = JObject.Parse(responceStr);
                authorName = j["full_name"].ToString();
            }
            catch (Exception e)
            {
                s_logger.Error("Failed in getAuthorById", e);
            }

            return authorName;
        }

        /// <summary>
        /// Search Yammer on Keyword
        /// </summary>
        /// <param name="keyword"></param>
        public List<CAProperties> getYammerSearchResults(string keyword)
        {
            // Searches Yammer for the keyword and returns one CAProperties per matching message. A
            // null keyword is searched as an empty string, and the keyword is URL-escaped.
            List<CAProperties> lstAdapterProperties = new List<CAProperties>();
            try
            {
                string url = @"https://www.yammer.com/api/v1/search.json?search=";
                url = url + Uri.EscapeDataString(keyword ?? string.Empty);
                string responseStr = string.Empty;
                Dictionary<string, string> nameObjectsMap = new Dictionary<string, string>();
                if (!string.IsNullOrEmpty(PluginConfigManager.accessToken))
                {
                    responseStr = MakeGetRequest(url, PluginConfigManager.accessToken);
                    if (responseStr != string.Empty)
                    {
                        var j = JObject.Parse(responseStr);
                        // The search response nests the message list under "messages", so that
                        // inner object is deserialized as a RootObject of its own.
                        string responseString = j["messages"].ToString();
                        RootObject rootObj = JsonConvert.DeserializeObject<RootObject>(responseString);
                        List<Message> yammerSearchMessages = rootObj.messages;
                        foreach (Message yammerSearchMessage in yammerSearchMessages)
                        {
                            string authorName = getAuthorById(yammerSearchMessage.sender_id);
                            CAProperties adapterProperties = new CAProperties();
                            adapterProperties.NotifiedUsers = new List<string>();
                            adapterProperties.Title = authorName;

                            if (yammerSearchMessage.notified_user_ids.Count() > 0)
                            {
                                foreach (var item1 in yammerSearchMessage.notified_user_ids)
                                {
                                    adapterProperties.NotifiedUsers.Add(getAuthorById(item1.ToString()));
                                }
                                if (adapterProperties.NotifiedUsers.Count() == 1)
                                    adapterProperties.Title = adapterProperties.Title + " => " + adapterProperties.NotifiedUsers[0];
                                else
                                    adapterProperties.Title = adapterProperties.Title + " => " + adapterProperties.NotifiedUsers[0] + " and " + (adapterProperties.NotifiedUsers.Count() - 1).ToString() + " more";
                            }


                            // Caches group names per group id for the rest of this call, so each
                            // group is requested at most once per search.
                            if (nameObjectsMap.ContainsKey(yammerSearchMessage.group_id))
                                adapterProperties.GroupName = nameObjectsMap[yammerSearchMessage.group_id];
                            else
                            {
                                adapterProperties.GroupName = GetYammerGroupNameById(yammerSearchMessage.group_id);
                                nameObjectsMap.Add(yammerSearchMessage.group_id, adapterProperties.GroupName);
                            }


                            adapterProperties.Description = yammerSearchMessage.body.plain;
                            adapterProperties.Author = authorName;
                            adapterProperties.Created = yammerSearchMessage.created_at;
                            adapterProperties.Url = yammerSearchMessage.web_url;
                            adapterProperties.MessageID = yammerSearchMessage.id;
                            lstAdapterProperties.Add(adapterProperties);
                        }
                    }
                }
                else
                {
                    s_logger.Info("In Yammer Search of PLugin: Access Token is empty");
                }

            }
            catch (Exception e)
            {
                s_logger.Error("Failed in Yammer Search of Yammer in PLugin", e);
            }

            return lstAdapterProperties;
        }

        /// <summary>
        /// Get the Yammer Group name by Group Id
        /// </summary>
        /// <returns></returns>
        private static string GetYammerGroupNameById(string groupId)
        {
            // Returns the group's full_name, or an empty string when the response is empty or
            // cannot be parsed.
            string groupName = string.Empty;
            try
            {
                string url = @"https://www.yammer.com/api/v1/groups/" + groupId + ".json";
                string responceStr = MakeGetRequest(url, PluginConfigManager.accessToken);

                if (!string.IsNullOrEmpty(responceStr))
                {
                    var j = JObject.Parse(responceStr);
                    groupName = j["full_name"].ToString();
                }

            }
            catch (Exception e)
            {
                s_logger.Error("Failed in GetYammerGroupNameById", e);
            }

            return groupName;
        }

        /// <summary>
        /// Method to make Get Request
        /// </summary>
        /// <param name="Url"></param>
        /// <returns></returns>
        private static string MakeGetRequest(string Url, string authHeader = null, bool AddCookies = false)
        {
            // Sends a GET and returns the body as text, or an empty string on any failure. Callers
            // check for empty rather than catching exceptions.
            string responseStr = string.Empty;
            try
            {
                // The fixed Yammer host in every URL is replaced with the configured base URL, so
                // all of these calls go wherever yammerUrl points.
                Url = Url.Replace("https://www.yammer.com", PluginConfigManager.yammerUrl);
                HttpWebRequest request = WebRequest.CreateHttp(Url);
                request.Method = "GET";
                if (AddCookies)
                {
                    request.CookieContainer = m_cookieContainer;
                }
                // The token is sent as an OAuth bearer header only when it is non-empty.
                if(!string.IsNullOrEmpty(authHeader))
                    request.Headers.Add("Authorization", "Bearer " + authHeader);
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                Stream stream = response.GetResponseStream();
                StreamReader reader = new StreamReader(stream);

                responseStr = reader.ReadToEnd();
                response.Close();
                reader.Close();

            }
            catch (Exception e)
            {
                s_logger.Error("Error in MakeGetRequest: " + e.Message, e);
            }
            return responseStr;
        }

        /// <summary>
        /// Method to Make Post Request
        /// </summary>
        /// <param name="method"></param>
        /// <param name="Url"></param>
        /// <param name="authHeader"></param>
        /// <param name="AddCookies"></param>
        /// <returns></returns>
        private static string MakePostRequest(string method, string Url, string yammerAction, string body, string messageId, string authHeader = null, bool AddCookies = false)
        {
            // Sends a request that has a JSON body and returns the response status name, such as
            // "OK" or "Created", or an empty string when the request fails or the server answers
            // with an error.
            string response_status = string.Empty;
            try
            {
                Url = Url.Replace("https://www.yammer.com", PluginConfigManager.yammerUrl);
                HttpWebRequest request = WebRequest.CreateHttp(Url);
                request.Method = method;
                if (AddCookies)
                {
                    request.CookieContainer = m_cookieContainer;
                }


                if (!string.IsNullOrEmpty(authHeader))
                    request.Headers.Add("Authorization", "Bearer " + authHeader);
                request.Headers.Add("accept-encoding", "gzip, deflate");
                request.ContentType = "application/json";


                string json_post = "{}";
                // Only a reply carries content. JsonConvert.ToString quotes and escapes the text,
                // while messageId is placed in unquoted, so it must be numeric for the JSON to be
                // valid. Like and unlike send "{}".
                if (yammerAction.ToLower().Equals("reply"))
                {
                    json_post = @"{
                                     ""body"": " + JsonConvert.ToString(body) + @",
                                     ""replied_to_id"": " + messageId + @",
                                     ""direct_to_user_ids"": []
                                 }";
                }

                var utf8 = new UTF8Encoding();
                byte[] encodedText = utf8.GetBytes(json_post);

                // ContentLength counts UTF-8 bytes, not characters, so it matches what is written
                // to the stream below.
                request.ContentLength = encodedText.Length;



                using (Stream requestStream = request.GetRequestStream())
                {
                    requestStream.Write(encodedText, 0, encodedText.Length);
                    requestStream.Close();
                }

                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                response_status = response.StatusCode.ToString();
                response.Close();

            }
            catch (Exception e)
            {
                s_logger.Error("Error in MakePostRequest: YammerAction" + yammerAction + " " + e.Message, e);
            }
            return response_status;
        }

        /// <summary>
        /// Get Yammer access Token
        /// </summary>
        public string GetYammerAccessToken()
        {
            // A null token is returned as an empty string.
            if (!string.IsNullOrEmpty(PluginConfigManager.accessToken))
                return PluginConfigManager.accessToken;
            else
                return string.Empty;
        }

        /// <summary>
        /// Set Yammer Access token
        /// </summary>
        public void SetYammerAccessToken(List<KeyValuePair<string, string>> pluginConfigurations)
        {
            // Reads the "AccessToken" pair. If it is absent, FirstOrDefault returns a default pair
            // whose Value is null, so the stored token becomes null rather than keeping its old
            // value.
            try
            {
                PluginConfigManager.accessToken = pluginConfigurations.Where((item) =>
                                               item.Key == "AccessToken").FirstOrDefault().Value;
            }
            catch (Exception e)
            {
                s_logger.Error("Failed in SetYammerAccessToken ", e);
            }
        }

        public bool IsYammerAccessTokenPresent()
        {
            if (!string.IsNullOrEmpty(PluginConfigManager.accessToken))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Organisation name taken from the plugin configuration.
        /// </summary>
        public string Name { get { return PluginConfigManager.pluginOrgName; } }

        /// <summary>
        /// Authentication cookie string set by SetCookieContainer, Login or loginUsingCredentials.
        /// </summary>
        public string PluginCookie { get; set; }

        /// <summary>
        /// Copied from PluginConfigManager.orgData by Initialize.
        /// </summary>
        public string OrgData { get; set; }

        /// <summary>
        /// Copied from PluginConfigManager.orgSocialChannelName by Initialize.
        /// </summary>
        public string OrgSocialChannel { get; set; }

        public string YammerGroupName { get; set; }

        /// <summary>
        /// Site domain prefix that the tree builders and the icon download put in front of relative
        /// paths.
        /// </summary>
        public string DomainUrl
        {
            get
            {
                return PluginConfigManager.domainUrl;
            }
        }
    }
}
