// Stand-in for DevComponents DotNetBar: the enumerations the built code names (look only).
namespace DevComponents.DotNetBar
{
    public enum eCornerType { Square, Rounded, Diagonal }
    public enum eStyleBorderType { None, Solid, Dash, Dot }
    public enum eColorSchemePart
    {
        None, BarBackground, BarBackground2, BarDockedBorder, ItemText, ItemPressedBackground, PanelBackground,
        PanelBackground2, PanelBorder, PanelText, ItemPressedBackground2
    }
    public enum eDotNetBarStyle { Office, OfficeXP, Office2003, VS2005, Office2007 }
    public enum eBorderType { None, SingleLine, Etched, Raised, Sunken, DoubleLine }
    [System.Flags]
    public enum eBorderSide { None = 0, Left = 1, Right = 2, Top = 4, Bottom = 8, All = 15 }
    public enum eMenuVisibility { VisibleAlways, VisibleIfRecentlyUsed }
    public enum eExplorerBarStockStyle { SystemColors, Blue, BlueSpecial, Silver, SilverSpecial }
    public enum eBackgroundImagePosition { Stretch, Center, Tile, TopLeft, TopRight, BottomLeft, BottomRight }
    public enum eTabLayoutType { FitContainer, FixedWithNavigationBox, MultiLine }
    /// <summary>
    /// Holds only ten members, where DotNetBar's eShortcut names many more shortcut keys, so its
    /// numeric values need not match.
    /// </summary>
    public enum eShortcut { None, F1, Ins, Del, F, CtrlA, CtrlC, CtrlV, CtrlX, CtrlZ }
    public enum eHorizontalItemsAlignment { Left, Center, Right }
    public enum eButtonColor { Flat, Office2007WithBackground, OrangeWithBackground, BlueWithBackground }
    public enum eTabStripStyle { Flat, Office, Office2003, VS2005, Office2007Document, Office2007Dock }
    public enum eTabStripAlignment { Top, Bottom, Left, Right }
    public enum eStyleTextAlignment { Near, Center, Far }
    public enum eProgressItemType { Standard, Marquee }
    public enum ePredefinedColorScheme { SystemColors, Blue2003, OliveGreen2003, Silver2003 }
    public enum eOrientation { Horizontal, Vertical }
    public enum eLayoutType { Toolbar, DockContainer, TaskList }
    public enum eGrabHandleStyle { None, Caption, Office2003 }
    public enum eDockSide { None, Left, Right, Top, Bottom, Document }
    public enum eButtonStyle { Default, ImageAndText, TextOnlyAlways }
}
