/*
 * Holds the history attribute name under which Load and Save keep LastModelId.
 */
using System.IO.Packaging;
using System.Web;
using CivilDataShortcut;
using System.Windows.Forms;

namespace CivilDataShortcut
{
    public partial class DataShortcutProject
    {
        public const string LastModelIdAttrName = "LastModelId";
    }
}
