/*
 * Plain value structs: a text and background brush pair for a tree item, and a checkbox state
 * paired with a block text color.
 */
using Microsoft.VisualBasic;
using System.Windows;
using System.Drawing;
using System.Windows.Media;

namespace DmWpfControls
{
public struct CheckBoxTreeViewItemColor
{
    public System.Windows.Media.Brush m_textBrush;
    public System.Windows.Media.Brush m_backGroundBrush;
}

public struct SelectionItem
{
    public bool Selected;  //used for selection checkbox state
    public System.Drawing.Color textColor; //Block color
}
}
