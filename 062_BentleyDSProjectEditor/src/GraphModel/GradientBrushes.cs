/*
 * Lazily builds five linear gradient brushes and caches them for the vertex backgrounds. Each
 * property creates its brush on first read, freezes it and returns the same instance afterwards.
 * Every brush blends two RGB colours at an angle of 90 degrees.
 */
using System.Windows.Media;

namespace Bentley.DSProjectEditor.GraphModel
{
    public static class GradientBrushes
    {
        private static Brush _projectBrush;
        private static Brush _masterBrush;
        private static Brush _sourceBrush;
        private static Brush _pressureNetworkBrush;
        private static Brush _profileBrush;

        public static Brush ProjectBrush
        {
            get {
                if (_projectBrush == null)
                {
                    // In this constructor the angle is given in degrees, and 90 runs the gradient
                    // from top to bottom.
                    _projectBrush = new LinearGradientBrush(Color.FromRgb(0x52, 0xED, 0xC7), Color.FromRgb(0x5A, 0xC8, 0xFB), 90);
                    // Freezing makes the brush immutable, so one instance can be shared by all
                    // vertices and used off the thread that created it.
                    _projectBrush.Freeze();
                }
                return _projectBrush; 
            }
        }
        public static Brush MasterBrush
        {
            get {
                if (_masterBrush == null)
                {
                    // Both stops use the same colour, so this brush renders as a solid fill.
                    _masterBrush = new LinearGradientBrush(Color.FromRgb(0xE0, 0xF8, 0xD8), Color.FromRgb(0xE0, 0xF8, 0xD8), 90);
                    _masterBrush.Freeze();
                }
                return _masterBrush; 
            }
        }

        public static Brush SourceBrush
        {
            get {
                if (_sourceBrush == null)
                {
                    _sourceBrush = new LinearGradientBrush(Color.FromRgb(0xF7, 0xF7, 0xF7), Color.FromRgb(0xD7, 0xD7, 0xD7), 90);
                    _sourceBrush.Freeze();
                }
                return _sourceBrush; 
            }
        }

        public static Brush PressureNetworkBrush
        {
            get {
                if (_pressureNetworkBrush == null)
                {
                    _pressureNetworkBrush = new LinearGradientBrush(Color.FromRgb(0xC8, 0x6e, 0xdf), Color.FromRgb(0xE4, 0xb7, 0xf0), 90);
                    _pressureNetworkBrush.Freeze();
                }
                return _pressureNetworkBrush; 
            }
        }

        public static Brush ProfileBrush 
        {
            get {
                if (_profileBrush == null)
                {
                    _profileBrush = new LinearGradientBrush(Color.FromRgb(0x5A, 0xD4, 0x27), Color.FromRgb(0xA4, 0xE7, 0x86), 90);
                    _profileBrush.Freeze();
                }
                return _profileBrush; 
            }
        }
    }
}
