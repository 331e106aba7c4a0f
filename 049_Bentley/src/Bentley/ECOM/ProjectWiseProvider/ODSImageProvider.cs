/*
 * Supplies icons for ODS components, classes and folders by asking a bound IOdsImageProvider for
 * class and folder images, and falls back to an embedded image when none is returned. GetImage
 * answers only the three ODS image types; it returns null for any other type and for a key without
 * an ID. A fallback result is flagged as default, while a looked-up icon gets a PNG file name
 * built from the key.
 */
using System;
using System.Globalization;
using Bentley.ECSystem;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Extensibility;
using Bentley.EC.Presentation.Image;
using Bentley.Collections;
using Bentley.EC.Plugin;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO.Compression;
using System.Drawing.Drawing2D;


namespace Bentley.ECOM.ProjectWiseProvider
    {
    //=====================================================================
    //	ODSImageProvider 
    //===========
    public abstract class ODSImageProvider : ImageProvider
        {
        /// <summary>
        /// Set once by the constructor and used for every class and folder lookup in GetImage.
        /// </summary>
        IOdsImageProvider m_odsImageProvider = null;

        const string ODS_PROVIDER_NAME = "ProjectWiseODSImageProvider";
        public ODSImageProvider (IOdsImageProvider boundProvider) : base()
            {
            Logger.Instance.debug("ODSImageProvider - Constructor");
            m_odsImageProvider = boundProvider;
            }

        public override ECPluginIdentifier GetECPluginIdentifier(ECSession ecSession)
            {
            CultureInfo cultureInfo = (ecSession == null) ? CultureInfo.CurrentUICulture : ecSession.UICulture;
            // The identifier is the same for every session; only its display text comes from the
            // localized resources.
            return new ECPluginIdentifier("Bentley.ECOM.ProjectWiseODSImageProvider", LocalizedStrings.ProjectWiseODSImageProvider);
            }
        public override ECImage GetImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters contextMap)
            {
            if (imageKey.ID == null)
                {
                return null; 
                }

            if (imageKey.Type != PWImageProvider.IMAGE_ODS_ICON && 
                imageKey.Type != PWImageProvider.IMAGE_ODS_CLASS_ICON &&
                imageKey.Type != PWImageProvider.IMAGE_ODS_FOLDER_ICON) 
                return null;
            
            ECImage retVal = new ECImage(imageKey);
            // The fallback starts as "ODSComponent", which the plain ODS icon type always gets
            // because it has no lookup branch. A folder that yields no icon switches it to
            // "ODSCriteria".
            String embeddedImage = "ODSComponent";
            System.Drawing.Image icon = null;
            if (imageKey.Type == PWImageProvider.IMAGE_ODS_CLASS_ICON)
                {
                // For a class icon, the key's ID is passed on unchanged as the class name.
                string className = imageKey.ID;
                icon = m_odsImageProvider.GetClassImage (connection, className, contextMap);
                }
            else if (imageKey.Type == PWImageProvider.IMAGE_ODS_FOLDER_ICON)
                {
                int folderId = 0;
                // If a folder key's ID is not an integer, the lookup is skipped and a warning is
                // logged. Because icon stays null, the key then takes the "ODSCriteria" fallback.
                if (int.TryParse(imageKey.ID, out folderId))
                    {
                    icon = m_odsImageProvider.GetFolderImage(connection, folderId, contextMap);
                    }
                else
                    {
                    Logger.Instance.warning("ImageKey.ID ({0}) conversion to int failed.", imageKey.ID);
                    }
                if (icon == null)
                    {
                    embeddedImage = "ODSCriteria";
                    }
                }
            if (icon == null)
                {
                string fileName;
                // The embedded image is chosen by name and the key's size, and its file name comes
                // back through the out parameter.
                retVal.Image = PWImageProvider.GetEmbeddedImage(embeddedImage, imageKey.Size, out fileName);
                retVal.SuggestedFileName = fileName;
                retVal.IsDefault = true;
                }
            else
            {
                // Type and ID are joined with no separator, so a key with ID "42" gets its type
                // text followed by "42.png".
                retVal.SuggestedFileName = imageKey.Type + imageKey.ID + ".png";
                retVal.Image = icon;
                retVal.IsDefault = false;
            }
            return retVal;
            }
        /// <summary>
        /// No image key is derived from a class, so class-based lookups get null.
        /// </summary>
        public override ImageKey GetKeyFromClass(RepositoryConnection connection, IECClass ecClass, Size size, IExtendedParameters extendedParameters)
            {
            return null;
            }
        }
    }
