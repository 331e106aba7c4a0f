/*
 * Models one notification entry for display: its kind, message text and timestamp, with Icon
 * working out an image path from the kind on every read.
 */
using System.Windows.Controls;
using GarlavelProject;

namespace LormeRel.ProjectPresentation
{
    public class NotifyItem
    {
        public NotifyItemType Type { get; set; }

        public string Icon
        {
            get
            {
                // Icon has no backing field, so each kind maps to a pack URI of an image inside
                // the LormeRel assembly, following Type whenever it changes.
                switch (Type)
                {
                    case NotifyItemType.Error:
                        return "/LormeRel;component/Images/Notifycations/error.png";
                    case NotifyItemType.Warning:
                        return "/LormeRel;component/Images/Notifycations/warning.png";
                    case NotifyItemType.Info:
                        return "/LormeRel;component/Images/Notifycations/info.png";
                    default:
                        return "";
                }

            }
        }
        public string Text { get; set; }

        public System.DateTime Time { get; set; }
    }
}
