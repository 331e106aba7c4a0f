using System.Windows;

namespace CivilDataShortcut.Presentation
{
    /// <summary>
    /// We intentionally not use anything specific from AutoCAD/Civil 3D here 
    /// So that this is universal interface and can be used in other modules as well
    /// </summary>
    public interface IWindowHook
    {
        void ProcessWindow(Window window);
    }
}
