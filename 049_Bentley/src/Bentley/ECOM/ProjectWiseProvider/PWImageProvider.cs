using System;
using System.Drawing;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.IO;
using Bentley.EC.Presentation.Image;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.ECSystem;
using Bentley.ECSystem.UI.Components;
using Bentley.ECSystem.UI;
using Bentley.Collections;
using DmsUtility;

using Bentley.Exceptions;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// A class that provides image resources based on image keys.
    /// </summary>
    public abstract class PWImageProvider : Bentley.EC.Plugin.ImageProvider
    {
        private static readonly string PW_MASTER_ICON = "masteroverlay";
        private static readonly string PW_EMPTY_ICON  = "empty";

        private static readonly string CACHE_APPL_KEY = "PWImageProviderCacheAppl";
        private static readonly string CACHE_STATUS_KEY = "PWImageProviderCacheStatus";

        /// <summary>
        /// Image provider key to tell there is no image
        /// </summary>
        public static readonly string KEY_NONE = "none";

        /// <summary>
        /// Image provider key to return an ECImage with the unknown ECClass error icon.
        /// </summary>
        public static readonly string KEY_ERROR = "error";
        
        /// <summary>
        /// ImageKey type to retrieve application icons
        /// </summary>
        public static readonly string ICON_APPLICATION = "pwapplicationicon";

        /// <summary>
        /// ImageKey type to retrieve master application icons.
        /// </summary>
        public static readonly string ICON_MASTER_APPLICATION = "pwmasterapplicationicon";

        /// <summary>
        /// ImageKey type to retrieve status icons
        /// </summary>
        public static readonly string ICON_STATUS = "pwstatusicon";

        /// <summary>
        /// ImageKey type to retrieve an icon based on the iconkey id.
        /// </summary>
        public static readonly string ICON_GENERIC = "pwicon";

        /// <summary>
        /// ImageKey type to retrieve the thumbnail timestamp.
        /// </summary>
        public static readonly string THUMBNAIL_TIMESTAMP = "thumnailtimestamp";

        /// <summary>
        /// Image key specifying that the ID field is an integer indicating the type of icon to retrieve
        /// </summary>
        public new static readonly string IMAGE_ODS_ICON = "odsicon";

        /// <summary>
        /// Image key specifying that the ID field is an ObjectSchema namespace prefix identifying a class containing an icon to retrieve
        /// </summary>
        public new static readonly string IMAGE_ODS_CLASS_ICON = "odsclassicon";

        /// <summary>
        /// Image key specifying that the ID field is an ObjectSchema namespace prefix identifying a folder containing an icon to retrieve.
        /// </summary>
        public new static readonly string IMAGE_ODS_FOLDER_ICON = "odsfoldericon";

        private const string PROJECTWISE_PROVIDER_NAME = "ProjectWiseImageProvider";

        private IDmsImageProvider     m_dmsImageProvider;

        /// <summary>
        /// Initialize a PWImageProvider with the DMS bound image provider. 
        /// </summary>
        /// <param name="boundProvider"></param>
        public PWImageProvider(IDmsImageProvider boundProvider)
            : base()
        {
            m_dmsImageProvider = boundProvider;
        }

        /// <summary>
        /// Get the ECPluginIdentifier for this object.
        /// </summary>
        /// <param name="ecSession"></param>
        /// <returns></returns>
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession ecSession)
        {
            return Utility.GetECPluginIdentifier(ecSession);
        }

        /// <summary>
        /// The a PWimage specified by the ImageKey
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="imageKey"></param>
        /// <param name="contextData"></param>
        /// <returns></returns>
        public override ECImage GetImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters contextData)
        {
            if (null == imageKey )
                throw ThrowingPolicy.Apply(new ArgumentNullException("imageKey"));

            // Ver 10.1 support
            if (imageKey.ID == null || 
                (imageKey.Type != PWImageProvider.ICON_APPLICATION && 
                 imageKey.Type != PWImageProvider.ICON_MASTER_APPLICATION &&
                 imageKey.Type != PWImageProvider.ICON_STATUS &&
                 imageKey.Type != PWImageProvider.ICON_GENERIC &&
                 imageKey.Type != "pwthumb" &&
                 imageKey.Type != PWImageProvider.THUMBNAIL_TIMESTAMP
                ))
                return null;

            if (ICON_STATUS == imageKey.Type)
            {
                return GetStatusImage(connection, imageKey.ID, m_dmsImageProvider.MakeStatusIconDelegate(connection, imageKey, contextData));
            }
            if (ICON_GENERIC == imageKey.Type)
            {
                return GetGenericImage(connection, imageKey, m_dmsImageProvider.MakeAppIconDelegate(connection,imageKey,contextData));
            }
            if ("pwthumb" == imageKey.Type)
            {
                return m_dmsImageProvider.GetThumbnailImage(connection, imageKey, contextData);
            }
            if (THUMBNAIL_TIMESTAMP == imageKey.Type)
            {
                return new ECImage(imageKey)
                {
                    SuggestedFileName = m_dmsImageProvider.GetThumbnailStamp(connection, imageKey.ID, contextData)
                };
            }

            // Ver10.1
            int applId = 0;
            string fileExtension = null;
            try
            {
                string[] splitter = imageKey.ID.Split('|');
                applId = Convert.ToInt32(splitter[0]);
                if (splitter.Length > 1)
                    fileExtension = splitter[1];
            }
            catch (SystemException ex)
            {
                Logger.Instance.debug("ImageKey.ID ({0}) conversion to int failed. {1}", imageKey.ID, ex.Message);
            }

            ECImage pwImage = new ECImage(imageKey);

            Image image = null;
            if (applId > 0)
            {
                image = RetrieveApplicationImage(connection, applId, m_dmsImageProvider.MakeAppIconDelegate(connection, imageKey, contextData));
                pwImage.IsDefault = false;
                pwImage.SuggestedFileName = imageKey.Type + applId.ToString() + ".png";
            }
            if (image == null)
            {
                pwImage = GetFileTypeImage(imageKey, fileExtension != null ? fileExtension : "");
                if (pwImage != null)
                    image = pwImage.Image;
            }

            if (imageKey.Type == PWImageProvider.ICON_MASTER_APPLICATION && image != null)
            {
                string overlayName;
                Bitmap overlayImage = GetEmbeddedImage(PW_MASTER_ICON, imageKey.Size, out overlayName);
                Bitmap baseImage = (Bitmap)image;
                Blend(ref baseImage, overlayImage);
                image = baseImage;
            }
            pwImage.Image = image;
            return pwImage;
        }

        /// <summary>
        /// The PWImageProvider does not provide any keys
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="ecClass"></param>
        /// <param name="size"></param>
        /// <param name="extendedParameters"></param>
        /// <returns></returns>
        public override ImageKey GetKeyFromClass( RepositoryConnection connection, IECClass ecClass, Size size, Bentley.Collections.IExtendedParameters extendedParameters )
        {
            //not supported
            return null;
        }

        /// <summary>
        /// Retrieves an icon stored in the documents table, whose id matches AppID.
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="applId">ICON table SID to search for.</param>
        /// <param name="GetAppImage">The delegate used to retrieve the image resource if it's not cached.</param>
        /// <returns>The associated document image.</returns>
        private Image RetrieveApplicationImage(RepositoryConnection connection,
            int applId, GetAppImageDel GetAppImage)
        {
            if (null == connection)
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));

            Image appImage = null;
            lock (connection.Session)
            {
                if (!connection.Session.Contains(CACHE_APPL_KEY))
                    connection.Session.Add(CACHE_APPL_KEY, new Hashtable());
            }
            Hashtable cache = (Hashtable)connection.Session[CACHE_APPL_KEY];
            if (cache.Contains(applId))
            {
                appImage = (Image)cache[applId];
            }
            else
            {
                appImage = GetAppImage(applId);
                lock (cache) cache[applId] = appImage;
            }
            if (appImage != null)
                appImage = new Bitmap(appImage);
            return appImage;
        }

        /// <summary>
        /// Retrieves the status imagebased on the status id.
        /// </summary>
        /// <param name="connection">The repository connection used.</param>
        /// <param name="status">The status id used to retrieve the image.</param>
        /// <param name="getStatusIcon">The delegate used to retrieve the image.</param>
        /// <returns>The associated image based on the status id.</returns>
        private ECImage GetStatusImage(RepositoryConnection connection, string status, GetStatusIconDel GetStatusIcon)
        {
            if (null == connection)
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));

            if( !connection.Session.Contains( CACHE_STATUS_KEY ) )
                connection.Session.Add( CACHE_STATUS_KEY, new Hashtable() );
            
            Hashtable cache = (Hashtable)connection.Session[CACHE_STATUS_KEY];

            if (!cache.Contains(status))
            {
                ECImage stImage = GetStatusIcon(status);
                lock (cache)
                {
                    if (!cache.Contains(status))
                        cache.Add(status, stImage);
                }
            }

            // Unfortunately, this shared cache has to return a copy because ECClassManagerSA.GetRetrySchema
            // (used to retry a query that fails with an unknown ECClass) disposes the returned resource.
            ECImage stCopy = new ECImage();
            ECImage stCached = cache[status] as ECImage;
            stCopy.Image = new Bitmap(stCached.Image);
            stCopy.IsDefault = stCached.IsDefault;
            stCopy.SuggestedFileName = stCached.SuggestedFileName;
            return stCopy;
        }

        private ECImage GetFileTypeImage(ImageKey imageKey, string fileExtension)
        {
            ECImage pwImage = new ECImage(imageKey);
            Image image = null;
            string suggestedFileName = null;
            image = GetFileTypeImage(fileExtension, imageKey.Size, ref suggestedFileName);
            pwImage.IsDefault = true;
            pwImage.SuggestedFileName = suggestedFileName;

            if (imageKey.Type == PWImageProvider.ICON_MASTER_APPLICATION && image != null)
            {
                string overlayName;
                Bitmap overlayImage = GetEmbeddedImage(PW_MASTER_ICON, imageKey.Size, out overlayName);
                Bitmap baseImage = (Bitmap)image;
                Blend(ref baseImage, overlayImage);
                image = baseImage;
                int indx = suggestedFileName.LastIndexOf(".");
                if (indx >= 0)
                {
                    pwImage.SuggestedFileName = suggestedFileName.Insert(indx, "_master");
                }
                else
                {
                    pwImage.SuggestedFileName = suggestedFileName + "_master";
                }
            }
            pwImage.Image = image;
            return pwImage;
        }

        /// <summary>
        /// Retrieve an ECImage based on a generic image id, ie folder, project, iicon.  
        /// These images are not cached.
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="imageKey"></param>
        /// <param name="GetAppImage"></param>
        /// <returns></returns>
        private ECImage GetGenericImage(RepositoryConnection connection, ImageKey imageKey, GetAppImageDel GetAppImage)
        {
            int appID = 0;
            switch (imageKey.ID)
            {
                case "FolderClosed" :
                case "FolderOpen" :
                    appID = -9; //ICON_Folder
                    break;
                case "ProjectClosed" :
                case "ProjectOpen" :
                    appID = -50; //ICON_Project
                    break;
                case "GenericDocument" :
                    appID = -2; //ICON_Doc_BaseFile
                    break;
                case "OpenConnection" :
                    appID = -36; //ICON_ProjOpened
                    break;
            }
                    
            ECImage image = null;
            if (appID != 0 && connection != null)
            {
                Image iicon = GetAppImage(appID);
                if (iicon != null)
                {
                    image = new ECImage();
                    image.Image = iicon;
                    image.IsDefault = false;
                    image.SuggestedFileName = imageKey.ID + ".png";
                    return image;
                }
            }
            string resname = GetFileIconFromType(imageKey.ID);
            if (resname == null)
                return null;

            image = new ECImage();
            image.Image = GetEmbeddedImage(resname, imageKey.Size, out resname);
            image.IsDefault = true;
            image.SuggestedFileName = resname;
            return image;
        }

        /// <summary>
        /// Get an embedded resource image that best fits the ImageKey
        /// </summary>
        /// <param name="fileExtension">The name of the icon file</param>
        /// <param name="size">The desired icon size</param>
        /// <param name="fileName">The name of the icon that best fits the Size provided</param>
        /// <returns>System.Drawing.Bitmap or null</returns>
        private Bitmap GetFileTypeImage(string fileExtension, Size size, ref string fileName)
        {
            fileName = GetFileIconFromExtension(fileExtension);
            return GetEmbeddedImage(fileName, size, out fileName);
        }

        private string GetFileIconFromExtension(string fileExtension)
        {
            if (fileExtension == null)
                return PW_EMPTY_ICON;

            string match = fileExtension.TrimStart('.').ToUpper();
            switch(match)
            {
                case "HTML":
                case "HTM":
                    return "html";
                case "MDB":
                    return "access";
                case "DWG":
                case "DXF":
                    return "autocad";
                case "DGN":
                case "HMR":
                    return "MicroStationv8";
                case "XLS":
                case "XLSX":
                    return "excel";
                case "DOC":
                case "DOCX": 
                case "RTF":
                    return "word";
                case "PPT":
                case "PPTX":
                    return "powerpoint";
                case "TXT":
                case "INI":
                    return "Notepad";
                case "GIF":	
                case "BMP":	
                case "TIFF":
                case "TIF":	
                case "CIT":	
                case "CAL":
                case "JPG":
                case "JPEG":
                case "PNG":
                    return "image";
                case "ZIP":
                case "ARC":	
                case "TAR":
                    return "zip";
                case "RDL":
                case "RED":
                case "XCM":
                    return "redlinedocument";
                case "JSM":
                    return "navigator";
                case "DPR":
                    return "dpr";
                case "IPS":
                    return "ips";
                case "IPARM":
                    return "iparm";
                case "PDF":
                    return "acrobat";
                default:
                    return PW_EMPTY_ICON;
            }
        }

        private string GetFileIconFromType(string iconTypeID)
        {
            switch (iconTypeID)
            {
                case "FolderClosed":
                    return "pw_folder";
                case "FolderOpen":
                    return "pw_folderselect";
                case "ProjectClosed":
                    return "pw_project";
                case "ProjectOpen":
                    return "pw_projectselect";
                case "CustomFolderClosed":
                    return "DMSCustomFolder";
                case "CustomFolderOpen":
                    return "customfolderopen";
                case "CustomFolderURL":
                    return "CustomFolderURL";
                case "GenericDocument":
                    return PW_EMPTY_ICON;
                case "OpenConnection":
                    return "datasourceopen";
                case "User":
                    return "pw_users";
                case "SavedQueryFolder":
                    return "pw_global_savedqueries";
                case "SavedQuery":
                    return "pw_savedquery";
                case "SearchResults":
                case "SavedQueryRoot":
                    return "DMSSavedQuery";
                case "SavedQueriesGlobal":
                    return "pw_global_savedqueries";
                case "SavedQueriesPersonal":
                    return "pw_personal_savedqueries";
                case "FlatSet":
                    return "pw_doc_Set";
                //V10.1
                case "Redline":
                    return "redlinedocument";
            }
            return null;
        }

        private void Blend(ref Bitmap baseImage, Bitmap overlayImage)
        {
            Bitmap newImage = new Bitmap(baseImage.Width, baseImage.Height);
            using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(newImage))
            {
                g.DrawImage(baseImage, 0, 0, baseImage.Width, baseImage.Height);
                g.DrawImage(overlayImage, 0, 0, overlayImage.Width, overlayImage.Height);
            }
            baseImage.Dispose();
            baseImage = newImage;
        }

        private static List<int> s_availableResourceSizes = new List<int>() { 16, 24, 32, 48, 64, 96 };

        private static Size GetNearestIconResourceSize(Size size)
        {
            if (Size.Empty == size || size.Width != size.Height)
                return Size.Empty;

            int edgeLength = size.Height;
            int indx = s_availableResourceSizes.FindIndex( delegate (int length) { return length >= edgeLength; } );

            if (-1 == indx) return Size.Empty;
           
            return new Size(s_availableResourceSizes[indx], s_availableResourceSizes[indx]);
        }

        /// <summary>
        /// Gets the embedded image based on a best fit by size provided.
        /// </summary>
        /// <param name="size">Desired image size</param>
        /// <param name="imageBaseName">The base image name, without extension or size info</param>
        /// <param name="suggestedFileName">The best size match image name</param>
        /// <returns></returns>
        public static Bitmap GetEmbeddedImage(String imageBaseName, Size size, out string suggestedFileName)
        {
            Assembly thisExe = Assembly.GetExecutingAssembly();
            Size match = GetNearestIconResourceSize(size);
            ManifestResourceInfo match_rinfo = null;
            suggestedFileName = null;

            if (Size.Empty != match)
            {
                suggestedFileName = imageBaseName.ToLower() + "_" + match.Width.ToString() + "x" + match.Height.ToString() + ".png";
                match_rinfo = thisExe.GetManifestResourceInfo(suggestedFileName);
            }
            if (match_rinfo == null)
            {
                suggestedFileName = imageBaseName + ".png";
                match_rinfo = thisExe.GetManifestResourceInfo(suggestedFileName);
            }
            if (match_rinfo == null)
            {
                suggestedFileName = null;
                return null;
            }
            Stream imgStream = thisExe.GetManifestResourceStream(suggestedFileName);
            return new Bitmap(imgStream);
        }
    }
}
