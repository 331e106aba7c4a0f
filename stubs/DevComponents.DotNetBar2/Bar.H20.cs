// Stand-in for more of DevComponents DotNetBar's Bar (added by H20 for 105's navigator): the selected dock tab item
// and auto-hide, kept as set.
namespace DevComponents.DotNetBar
{
    public partial class Bar
    {
        public DockContainerItem SelectedDockContainerItem { get; set; }
        public bool AutoHide { get; set; }
    }
}
