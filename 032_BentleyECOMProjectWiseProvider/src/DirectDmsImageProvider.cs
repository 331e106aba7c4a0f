/*
 * Supplies document-management images: status icons and application icons through delegates that
 * close over the connection and image key, document thumbnails, and thumbnail timestamps. A status
 * icon is first requested from the server and falls back to an embedded resource chosen by status
 * name. A thumbnail is requested for the id in the image key. When none comes back, or the key
 * marks an error or none, a 96 by 96 white bitmap with centered text is drawn instead and flagged
 * as default.
 */
using System;
using System.Globalization;
using System.Drawing;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.EC.AbstractUI;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.View;
using Bentley.Collections;
using Bentley.Exceptions;
using DMSServerExtension;
using ECNavigation = Bentley.EC.Presentation.Navigation.NavNode;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    //-----------------------------------------------------------------------------------------------------
    // Friends: no one
    //-----------------------------------------------------------------------------------------------------
    internal class DirectDmsImageProvider : IDmsImageProvider
        {
        /// <summary>
        /// Bounds for the placeholder text size; the fitting loop tries sizes from the larger value
        /// down to the smaller.
        /// </summary>
        private static readonly int MAX_FONT_SIZE = 16;
        private static readonly int MIN_FONT_SIZE = 4;

        /// <summary>
        /// The returned delegate is called later with a status string and uses the connection and
        /// image key captured here.
        /// </summary>
        GetStatusIconDel IDmsImageProvider.MakeStatusIconDelegate(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters contextData)
            {
            return delegate (string status)
                {
                bool isDefault = false;
                Image image = DMSIconRetriever.GetStatusIcon (connection, status);
                // This name is kept only when the server supplies the icon; the fallback path
                // replaces it.
                string suggestedFileName = status + ".png";

                if (null == image)
                    {
                    string resourceName = null;

                    // Each known status maps to an embedded resource name, and the CheckedOut,
                    // GoingOut and CommingIn statuses share the locked icon. Unrecognised statuses
                    // get the unknown icon, so a fallback image is always requested.
                    switch (status)
                        {
                        case "ReadOnly":
                            resourceName = "pw_doc_status_checked_in_readonly";
                            break;
                        case "ReadWrite":
                            resourceName = "pw_doc_status_checked_in_writeaccess";
                            break;
                        case "Exported":
                            resourceName = "pw_doc_status_exported";
                            break;
                        case "CheckedOutToMe":
                            resourceName = "pw_doc_status_checked_out";
                            break;
                        case "FinalStatus":
                            resourceName = "pw_doc_status_final";
                            break;
                        case "VersionFinalStatus":
                            resourceName = "finalversion";
                            break;
                        case "SharedOut":
                            resourceName = "pw_doc_status_shared_checked_out";
                            break;
                        case "SharedOutToMe":
                            resourceName = "pw_doc_status_shared_checked_out_to_me";
                            break;
                        case "CheckedOut":
                        case "GoingOut":
                        case "CommingIn":
                            resourceName = "pw_doc_status_locked";
                            break;
                        default:
                            resourceName = "pw_doc_status_unknown";
                            break;
                        }

                    // The out parameter overwrites the status-based file name with the one
                    // returned by the embedded image lookup, and IsDefault marks the image as a
                    // fallback.
                    image = PWImageProvider.GetEmbeddedImage(resourceName, imageKey.Size, out suggestedFileName);
                    isDefault = true;
                    }

                return new ECImage() { Image = image, IsDefault = isDefault, SuggestedFileName = suggestedFileName };
                };
            }
        
        /// <summary>
        /// Only the large application icon is handed back; the small one filled in by the same call
        /// is discarded.
        /// </summary>
        GetAppImageDel IDmsImageProvider.MakeAppIconDelegate(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters contextData)
            {
            return delegate (int applId)
                {
                Image qlargeImage = null;
                Image qsmallImage = null;
                DMSIconRetriever.GetApplIcon (connection, applId, ref qlargeImage, ref qsmallImage);
                return qlargeImage;
                };
            }

        ECImage IDmsImageProvider.GetThumbnailImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters contextData)
            {
            if (connection == null)
                {
                throw ThrowingPolicy.Apply (new ArgumentNullException("connection"));
                }

            // Only the text before the first '|' in the key ID is used; for example, "abc|96"
            // gives "abc". An ID with no '|' is used whole.
            string componentOrDocID = imageKey.ID.Split('|')[0];
            // The UI culture name later goes into placeholder file names, so placeholders drawn in
            // different languages get distinct names.
            CultureInfo suggestedFileNameCulture = connection.Session.UICulture;
            Image thumbImg = null;
            string generatedIconText = null;
            string suggestedFileNameNonDefault = "unknown";
            string iconText = null;

            // An error key skips the server call and produces the Error placeholder under the base
            // name "error".
            if (componentOrDocID.Equals(PWImageProvider.KEY_ERROR))
                {
                generatedIconText = LocalizedStrings.Error;
                suggestedFileNameNonDefault = "error";
                }
            else if (componentOrDocID.Equals(PWImageProvider.KEY_NONE))
                {
                // Do nothing, generate the default image.
                }
            else
                {
                iconText = componentOrDocID;
                // Any failure while fetching the thumbnail is logged at debug level and turned
                // into the Error placeholder, so the caller receives an image instead of an
                // exception.
                try
                    {
                    thumbImg = DMSIconRetriever.GetThumbnail(connection, iconText);
                    }
                catch(Exception e)
                    {
                    Logger.Instance.debug("Thumbnail generation for document '{0}' failed. {1}", iconText, e.Message);
                    generatedIconText = LocalizedStrings.Error;
                    suggestedFileNameNonDefault = "error";
                    }
                }

            ECImage eCImage = new ECImage();
            if (null == thumbImg)
                {
                // An unindexed document, empty folder/workarea/docversion. 
                // A folder or work areas, etc. 
                // An error occurred.
                // Different cases based on the nonthumb type code which says. 
                if (null == generatedIconText)
                    {// Unindexed.
                    // Reached for the none key and for documents where the server returned no
                    // thumbnail without throwing.
                    generatedIconText = LocalizedStrings.NotIndexed;
                    }

                // The placeholder is a fixed 96 by 96 pixels, whatever size the image key asks
                // for.
                int cx = 96;
                int cy = 96;

                Bitmap bitmap = new Bitmap(cx, cy);
                Graphics g = Graphics.FromImage(bitmap);

                try
                    {
                    // Make the background of the bitmap white.
                    g.Clear(Color.FromArgb(0));
                    Rectangle rect = new Rectangle();
                    rect.X = 0;
                    rect.Y = 0;
                    rect.Width = cx;
                    rect.Height = cy;
                    g.FillRectangle(Brushes.White, rect);

                    StringFormat sf = new StringFormat();
                    sf.Alignment = StringAlignment.Center;
                    sf.LineAlignment = StringAlignment.Center;

                    Font font = null;
                    // Sizes are tried from 16 down to 4, stopping at the first size whose measured
                    // width fits within 96 pixels. If none fits, the loop ends with the 4-point
                    // font, which is then used.
                    for (int fontSize = MAX_FONT_SIZE; fontSize >= MIN_FONT_SIZE; fontSize--)
                        {
                        font = new Font("Arial", fontSize, FontStyle.Regular);
                        SizeF size = g.MeasureString(generatedIconText, font);
                        // Only the width is tested; the height of the measured text is not
                        // compared with the rectangle.
                        if (size.Width <= rect.Width)
                            {
                            break;
                            }
                        }
                    // The text is drawn in light gray and centered both ways in the full
                    // rectangle, using the StringFormat set up above.
                    g.DrawString(generatedIconText, font, new SolidBrush(Color.FromArgb(0xeb, 0xeb, 0xeb)), rect, sf);
                    }
                finally
                    {
                    // The Graphics object is released in finally, so it is freed even when drawing
                    // throws; the bitmap itself is kept and returned.
                    if (g != null) ((IDisposable)g).Dispose();
                    }

                thumbImg = bitmap;
                eCImage.IsDefault = true;
                // For example, the base name "error" with culture "de-DE" gives "error.de-DE.png";
                // the not-indexed case keeps the base name "unknown".
                eCImage.SuggestedFileName = suggestedFileNameNonDefault + "." + suggestedFileNameCulture.Name + ".png";
                }             
            else
                {
                eCImage.IsDefault = false;
                // A real thumbnail is named after the document id taken from the key, for example
                // "abc.png".
                eCImage.SuggestedFileName = iconText + ".png";
                }

            eCImage.Image = thumbImg;
            return eCImage;
            }

        /// <summary>
        /// The timestamp comes straight from the server helper for the given document GUID; the
        /// context data does not affect it.
        /// </summary>
        string IDmsImageProvider.GetThumbnailStamp(RepositoryConnection connection, string documentGuid, IExtendedParameters contextData)
            {
            return DMSIconRetriever.GetThumbnailTimestamp(connection, documentGuid);
            }
        }
    }
