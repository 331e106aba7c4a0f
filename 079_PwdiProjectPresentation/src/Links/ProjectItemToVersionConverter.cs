/*
 * Turns a ProjectItem into its version text: an empty string for anything that is not an item, a
 * localized initial label for version "#0", and a localized active-version label (prefixed by
 * VersionUI when present) for an empty version. Any other version string is returned as is.
 */
using System;
using System.Windows.Data;

namespace PwdiProjectPresentation.Links
{
    public class ProjectItemToVersionConverter: IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            PwdiProject.ProjectItem pItem = value as PwdiProject.ProjectItem;
            if (pItem == null)
                return "";
            // "#0" is checked before the empty case, so it never gets the active label.
            if (pItem.Version == "#0")
                return PwdiProjectPresentation.LocalizedStrings.Initial;
            else if(String.IsNullOrEmpty(pItem.Version))
            {
                if (pItem.VersionUI != null)
                    return pItem.VersionUI + " " + PwdiProjectPresentation.LocalizedStrings.ProjectItemToVersionConverter_Convert__Active_Version_;
                return PwdiProjectPresentation.LocalizedStrings.ProjectItemToVersionConverter_Convert__Active_Version_;
            }
            return pItem.Version;

        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Conversion runs one way only, so bindings using it cannot write back.
            throw new NotSupportedException();
        }
    }
}
