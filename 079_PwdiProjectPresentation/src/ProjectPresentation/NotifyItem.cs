/*
 * Holds one notification entry (type, text and time) and maps its type to a packed resource image
 * path for display.
 */
using System;

namespace PwdiProjectPresentation.ProjectPresentation
{
    public class NotifyItem
    {
        public NotifyItemType Type { get; set; }

        public string Icon {
            get {
                switch (Type)
                {
                    case NotifyItemType.Error:
                        return @"/PwdiProjectPresentation;component/Images/Notifycations/error.png";
                    case NotifyItemType.Warning:
                        return @"/PwdiProjectPresentation;component/Images/Notifycations/warning.png";
                    case NotifyItemType.Info:
                        return @"/PwdiProjectPresentation;component/Images/Notifycations/info.png";
                }
                // Any type other than Error, Warning or Info yields an empty path.
                return "";
            }
        }

        public string Text { get; set; }
        public DateTime Time { get; set; }
    }
}
