/*
 * Exposes the printer list for project settings editors, sorted alphabetically and empty when no
 * observer exists.
 */
using System.Collections.Generic;
using System.Linq;

namespace PwdiProjectPresentation.Editors
{
    public class ProjectSettingsSources
    {
        /// <summary>
        /// List of all printers supported by the project
        /// </summary>
        public static List<string> Printers
        {
            get
            {
                // With no observer set, a new empty list is returned.
                if (ObservableCommand.Observer == null)
                    return new List<string>();
                return ObservableCommand.Observer.SupportedPrinters.OrderBy(itm => itm).ToList<string>();
            }
        }
    }
}
