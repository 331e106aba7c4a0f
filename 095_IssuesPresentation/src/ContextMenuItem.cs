using IssuesPresentation.Utils;

namespace IssuesPresentation
{
    /// <summary>
    /// Item of an issue's context menu; Separator stands for a line between items
    /// </summary>
    public class ContextMenuItem
    {
        public static readonly ContextMenuItem Separator = new ContextMenuItem();

        public string Name { get; set; }

        public object Parameter { get; set; }

        public ObservableCommand ItemCommand { get; set; }

        public bool IsSeparator { get { return this == Separator; } }
    }
}
