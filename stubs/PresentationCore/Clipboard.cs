// Stand-in for WPF's PresentationCore (added for the CAD plug-in's dialog hooks, 111): the clipboard's text, held in
// memory for the process (the compare information dialog's Copy, a drawing tab's full path).
namespace System.Windows
{
    public static class Clipboard
    {
        private static string s_text = "";

        public static string GetText() { return s_text; }

        public static void SetText(string text)
        {
            if (text == null)
                throw new ArgumentNullException("text");
            s_text = text;
        }
    }
}
