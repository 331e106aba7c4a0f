/*
 * Declares the status, priority, permission and dialog enums used by providers, plus an interface
 * for showing and hiding a notification.
 */
using System.Windows.Forms;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Runtime.Serialization.Formatters.Soap;
using pwintegrator.Interop;

namespace DS
{
    #region public enum ErrStatus

    public enum ErrStatus
    {

        OK = 0,
        Cancel = 1,
        OpenFromDisk = 2,
        Fail = 3,
        NotConnected = 4
    }

    #endregion

    #region public enum NotificationPriority

    public enum NotificationPriority
    {
        /// <summary>
        /// Sits below verylow, so the real priorities run from 0 to 5.
        /// </summary>
        unknown = -1,
        verylow = 0,
        low = 1,
        normal = 2,
        abovenormal = 3,
        high = 4,
        highest = 5,
    }
    #endregion 

    #region INotificationWindow interface

    public interface INotificationWindow
    {
        /// <summary>
        /// Implementers show the text with its caption; the priority lets them rank or style the
        /// message.
        /// </summary>
        void WriteNotification(string str, string caption, NotificationPriority priority);
        void HideNotification();
    }
    #endregion

    #region public enum PermResult

    public enum PermResult
    {
        AllowOpenIgnoreClose = 0,
        AllowOpenNotifyClose = 1,
        DenyOpen = 2
    }

    #endregion

    #region public enum OpenDlgType
    public enum OpenDlgType
    {
        All = 0,
        Family = 1,
        Project =2
    }
    #endregion

    #region SelectFileDialogFlags
    public enum SelectFileDialogFlags
    {
        /// <summary>
        /// Each value is a separate bit, so the two flags can be combined with a bitwise OR.
        /// </summary>
        DisableReadonlyCheckBox = 0x00000002,
        NoOpenFromDiskButton = 0x00000100
    }
    #endregion
}
