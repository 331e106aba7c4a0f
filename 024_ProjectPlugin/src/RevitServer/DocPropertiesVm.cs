/*
 * View model for the properties dialog of a Revit Server document. Name and path are copied from
 * the project item at construction. Preview image and raw model info are fetched from the provider
 * by repository id on first read and cached. GetDisplayProperties picks known keys from the raw
 * info and relabels them with localized names, reformatting dates and size. When the raw info is
 * null, Properties is null, which the properties command treats as a missing file.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Media.Imaging;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.RevitServer
{
    /// <summary>
    /// VM for DocProperties view
    /// </summary>
    public class DocPropertiesVm : PropertyObservable
    {
        private readonly RevitServerProvider _provider;
        private readonly PwdiProject.ProjectItem _item;
        /// <summary>
        /// Cached preview; a null result from the provider is not cached, so each read retries the
        /// fetch.
        /// </summary>
        private BitmapImage _preview;
        /// <summary>
        /// Cached display properties; a null result is not cached, so each read calls the provider
        /// again.
        /// </summary>
        private Dictionary<string, string> _properties;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="provider">RS provider</param>
        /// <param name="item">Node item</param>
        public DocPropertiesVm(RevitServerProvider provider, PwdiProject.ProjectItem item)
        {
            _provider = provider;
            _item = item;
            DocumentName = item.Name;
            // Both values are read at construction, so the item and its Document must be non-null
            // here.
            DocumentPath = item.Document.RepositoryPath;
        }

        /// <summary>
        /// Document name
        /// </summary>
        public string DocumentName { get; private set; }

        /// <summary>
        /// Document path
        /// </summary>
        public string DocumentPath { get; private set; }

        /// <summary>
        /// Model preview image
        /// </summary>
        public BitmapImage Preview
        {
            get
            {
                if (_preview != null)
                    return _preview;
                // Fetches by the document's repository id, not by its path.
                _preview = _provider.GetModelImage(_item.Document.RepositoryId);
                return _preview;
            }
        }

        /// <summary>
        /// Model properties
        /// </summary>
        public Dictionary<string, string> Properties
        {
            get
            {
                if (_properties != null)
                    return _properties;
                // The raw model info is converted once and only the converted dictionary is kept.
                _properties = GetDisplayProperties(_provider.GetModelInfo(_item.Document.RepositoryId));
                return _properties;
            }
        }

        /// <summary>
        /// Converts raw properties to display properties
        /// </summary>
        /// <param name="sourceProperties">Source properties</param>
        /// <returns>Dictionary of properties for display</returns>
        private Dictionary<string, string> GetDisplayProperties(Dictionary<string, string> sourceProperties)
        {
            // Null raw info gives null here, which callers treat as the model not existing.
            if (sourceProperties == null)
                return null;
            var dict = new Dictionary<string, string>();
            string path;
            // Missing keys are left out rather than shown empty, and entries are added in a fixed
            // order: path, created, modified, user, size.
            if (sourceProperties.TryGetValue("Path", out path))
                dict.Add(LocalizedStrings.DocPropertiesVm_GetDisplayProperties_Path, path);
            string sDate;
            DateTime date;
            // A date is kept only if DateTime.TryParse accepts it under the current culture; it is
            // then reformatted for display in the current culture.
            if (sourceProperties.TryGetValue("DateCreated", out sDate) && DateTime.TryParse(sDate, out date))
                dict.Add(LocalizedStrings.DocPropertiesVm_GetDisplayProperties_Date_Created, date.ToString(CultureInfo.CurrentCulture));
            if (sourceProperties.TryGetValue("DateModified", out sDate) && DateTime.TryParse(sDate, out date))
                dict.Add(LocalizedStrings.DocPropertiesVm_GetDisplayProperties_Date_Modified, date.ToString(CultureInfo.CurrentCulture));
            string user;
            if (sourceProperties.TryGetValue("LastModifiedBy", out user))
                dict.Add(LocalizedStrings.DocPropertiesVm_GetDisplayProperties_Last_modified_by, user);
            string sSize;
            long size;
            // A size that is not a valid long, such as "abc", is dropped; a valid byte count is
            // formatted by Win32.BytesToUIString.
            if (sourceProperties.TryGetValue("ModelSize", out sSize) && long.TryParse(sSize, out size))
                dict.Add(LocalizedStrings.DocPropertiesVm_GetDisplayProperties_Model_Size, Win32.BytesToUIString(size));
            // When no known key is present the result is an empty dictionary, not null, so the
            // dialog still opens.
            return dict;
        }
    }
}
