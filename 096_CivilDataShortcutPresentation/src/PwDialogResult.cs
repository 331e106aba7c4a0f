/*
 * Outcome returned by SelectFolder: OK, Cancel or FromDisk.
 */
namespace CivilDataShortcut.Presentation
{
    
    public enum PwDialogResult
    {
        OK,
        Cancel,
        FromDisk
    };
}
