// Stand-in for WPF's PresentationCore (added for the project editor's tests, 062): the cursor that overrides every
// window's while the editor works (its wait cursor).
namespace System.Windows.Input
{
    public sealed class Cursor
    {
        internal Cursor(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    public static class Cursors
    {
        public static Cursor Wait { get; } = new Cursor("Wait");
    }

    public static class Mouse
    {
        public static Cursor OverrideCursor { get; set; }
    }
}
