/*
 * Owner-draws a list of Link items. Each row shows a status icon, the link name, a status label, a
 * filesystem path, a second path (or a prompt to double-click), and a "..." push button near the
 * right edge. Initialize must run before the list is shown: it sets owner-draw mode, row height,
 * fonts, bitmaps, localized texts and the -1 sentinels that the drawing and mouse code test. The
 * mouse handlers track which row's button is hot or pressed and repaint only that button through
 * InvalidateLinkButton, which makes OnDrawItem draw the button alone. A left release over a button
 * raises OnLinkButtonClick, and typed letters and digits build a search prefix that a timer clears
 * after a pause.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using DocumentStorage;

namespace PWRevitIntegr
{
    public partial class LinksListBox : ListBox
    {
        #region Constants
        /// <summary>
        /// Milliseconds without a key press after which the typed-ahead search text is discarded;
        /// Initialize passes it to the timer as its interval.
        /// </summary>
        private const int NAVIGATION_RESET_TIME_MS = 900;

        /// <summary>
        /// Static brushes shared by every instance: red marks an unresolved link's title, green a
        /// resolved one, and grey the path text of an unresolved link.
        /// </summary>
        private static SolidBrush m_redBrush = new SolidBrush(Color.FromArgb(213, 0, 0));
        private static SolidBrush m_greenBrush = new SolidBrush(Color.FromArgb(0, 153, 0));
        private static SolidBrush m_greyBrush = new SolidBrush(Color.FromArgb(174, 174, 174));

        /// <summary>
        /// These capture SystemColors when the type is initialized; selected rows use the highlight
        /// pair and other rows use the window pair.
        /// </summary>
        private static SolidBrush m_systemHighlightBrush = new SolidBrush(SystemColors.Highlight);
        private static SolidBrush m_systemHighlightTextBrush = new SolidBrush(SystemColors.HighlightText);
        private static SolidBrush m_systemWindowBrush = new SolidBrush(SystemColors.Window);
        private static SolidBrush m_systemWindowTextBrush = new SolidBrush(SystemColors.WindowText);

        /// <summary>
        /// Light line drawn along the top of each row and under the last row.
        /// </summary>
        private static Pen m_separatorPen = new Pen(Color.FromArgb(233, 234, 235));
        #endregion

        #region Private class members
        private ToolTip m_toolTip;

        private Font m_titleFont;
        private Font m_regularFont;

        private Bitmap m_bmpLinkResolved;
        private Bitmap m_bmpLinkUnresolved;
        private Bitmap m_bmpLinkProposed;

        private string m_linkResolvedText;
        private string m_linkUnresolvedText;
        private string m_linkProposedText;
        private string m_doubleClickToSelectText;

        private int m_currentHoveredLinkIndex;
        private int m_currentHoveredLinkPartIndex;

        /// <summary>
        /// Index of the row whose browse button is currently hot or pressed, or -1 when there is
        /// none; HoverLinkButton and UnhoverLinkButton keep it in step with the repaints.
        /// </summary>
        private int m_linkIndexOfCurrentButton;
        /// <summary>
        /// When not -1, OnDrawItem draws only this row's browse button and nothing else; it is -1
        /// except during InvalidateLinkButton's synchronous repaint.
        /// </summary>
        private int m_linkToInvalidate;
        /// <summary>
        /// True between a left press and its release on a row; it makes the tracked button draw as
        /// Pressed rather than Hot.
        /// </summary>
        private bool m_isDown;

        /// <summary>
        /// Padding derived from the font height in Initialize; the button rectangle is shifted by
        /// it vertically and the icon rectangle in both directions.
        /// </summary>
        private int m_horizontalSpace;

        private System.Windows.Forms.Timer timerKeyNavigation;
        /// <summary>
        /// Letters and digits typed since the timer last fired; it starts empty so that characters
        /// can be appended.
        /// </summary>
        private string m_currentNavigationText;
        #endregion

        #region Fileds
        /// <summary>
        /// Strict comparisons, so points on the left or top edge count as outside the rectangle.
        /// </summary>
        private bool IsPointInRectangle(Point point, Rectangle rectangle)
        {
            if (point.X > rectangle.X && (point.X < rectangle.X + rectangle.Width) &&
                (point.Y > rectangle.Y) && (point.Y < rectangle.Y + rectangle.Height))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Sizes the button from the control font. For example, with Font.Height 16 the padding is
        /// 6, so Y moves up by 15; the button is (int)43.2 = 43 wide and 28 high, and its X is the
        /// row width minus (int)59.2 = 59.
        /// </summary>
        private Rectangle GetButtonRectangleByLinkIndex(int index)
        {
            Rectangle rct = GetItemRectangle(index);
            rct.Y -= (int)(m_horizontalSpace * 2.5f);

            int backIconaSize = (int)(Font.Height * 3.7f);
            rct.X = rct.Width - backIconaSize;
            rct.Width = (int)(Font.Height * 2.7f);
            rct.Height = (int)(Font.Height * 1.75f);

            return rct;
        }

        /// <summary>
        /// Places the status label directly right of the rectangle that
        /// GetTitleRectangleByLinkIndex returns, sized to the status text as measured in the title
        /// font.
        /// </summary>
        private Rectangle GetStatusRectangleByLinkIndex(int index)
        {
            GetStatusIconRectangleByLinkIndex(index);

            Rectangle rct;
            Size sz = TextRenderer.MeasureText(GetStatusByLinkIndex(index), m_titleFont);

            rct = GetTitleRectangleByLinkIndex(index);
            rct.X += rct.Width;
            rct.Width = sz.Width;
            rct.Height = sz.Height;

            return rct;
        }

        private Rectangle GetStatusIconRectangleByLinkIndex(int index)
        {
            Rectangle rct = GetItemRectangle(index);
            rct.Y += (int)(m_horizontalSpace);
            rct.X += (int)(m_horizontalSpace + 2);
            rct.Width = m_titleFont.Height + 2;
            rct.Height = m_titleFont.Height + 2;

            return rct;
        }

        /// <summary>
        /// A null PathPW reads as unresolved; otherwise auto-resolved links read as proposed and
        /// the rest as resolved. Items that are not Link give null.
        /// </summary>
        private string GetStatusByLinkIndex(int index)
        {
            Link link = Items[index] as Link;
            if (null == link)
            {
                return null;
            }

            string status;
            if (null == link.PathPW)
            {
                status = m_linkUnresolvedText;
            }
            else
            {
                string pwFilename = link.IsAutoResolved ? m_linkProposedText : m_linkResolvedText;
                status = pwFilename;
            }

            return status;
        }

        /// <summary>
        /// Update forces OnDrawItem to run now, while m_linkToInvalidate holds the index, so only
        /// the button is redrawn; resetting it to -1 afterwards lets later paints draw whole rows
        /// again.
        /// </summary>
        private void InvalidateLinkButton(int index)
        {
            Rectangle rct = GetButtonRectangleByLinkIndex(index);

            m_linkToInvalidate = index;
            Invalidate(rct);
            Update();
            m_linkToInvalidate = -1;
        }

        /// <summary>
        /// Moving onto a different row's button repaints the old one in its normal look, then
        /// records and repaints the new one; repeated moves over the same button cause no repaint.
        /// </summary>
        private void HoverLinkButton(int index)
        {
            int hover = m_linkIndexOfCurrentButton;
            if (index != hover)
            {
                UnhoverLinkButton(hover);

                m_linkIndexOfCurrentButton = index;
                InvalidateLinkButton(index);
            }
        }

        /// <summary>
        /// Does nothing when no button is hot, so callers may pass -1. Otherwise it clears the
        /// tracked index and repaints the previously hot button and the passed row's button,
        /// repainting only once when they are the same.
        /// </summary>
        private void UnhoverLinkButton(int index)
        {
            int hover = m_linkIndexOfCurrentButton;
            if (-1 != hover)
            {
                int temp = hover;
                m_linkIndexOfCurrentButton = -1;

                if (index != temp)
                {
                    InvalidateLinkButton(temp);
                }

                InvalidateLinkButton(index);
            }
        }

        /// <summary>
        /// The button state starts as Normal, becomes Default when the row has focus, and becomes
        /// Hot or Pressed (the latter while m_isDown) when this row's button is the tracked one. On
        /// a selected row the highlight is filled under the button first.
        /// </summary>
        private void DrawBrowseButtonByLinkIndex(DrawItemEventArgs e)
        {
            // With no items, e.Index names no row, so nothing is drawn.
            if (0 == Items.Count)
            {
                return;
            }

            Rectangle rct = GetButtonRectangleByLinkIndex(e.Index);
            Point mousePosition = MousePosition;
            PointToClient(mousePosition);

            PushButtonState pushButtonState = PushButtonState.Normal;
            if ((e.State & DrawItemState.Focus) == DrawItemState.Focus)
            {
                pushButtonState = PushButtonState.Default;
            }

            if (e.Index == m_linkIndexOfCurrentButton)
            {
                if (!m_isDown)
                {
                    pushButtonState = PushButtonState.Hot;
                }
                else
                {
                    pushButtonState = PushButtonState.Pressed;
                }
            }

            
            if (0 != (e.State & DrawItemState.Selected))
            {
                e.Graphics.FillRectangle(m_systemHighlightBrush, rct);
            }

            ButtonRenderer.DrawButton(e.Graphics, rct, "...", Font, false, pushButtonState);
        }
        #endregion

        #region Overrides
        /// <summary>
        /// Draws in one of two modes. While a single button is being refreshed, other rows are left
        /// as already painted. Otherwise the whole row is drawn: background, separators, button,
        /// icon, then four text lines, each clipped with an ellipsis and drawn with NoPrefix so
        /// that '&amp;' shows literally.
        /// </summary>
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            if (-1 != m_linkToInvalidate)
            {
                if (m_linkToInvalidate == e.Index)
                {
                    DrawBrowseButtonByLinkIndex(e);
                }

                return;
            }

            e.DrawBackground();

            Link link = null;
            // An index outside Items throws, for example -1 on an empty list; the row then keeps
            // only the default background drawn above.
            try
            {
                link = Items[e.Index] as Link;
            }
            catch (Exception)
            {
                return;
            }

            SolidBrush titleBrush, sourcePathBrush;

            // A non-null PathPWMoniker marks the link as resolved: green title, resolved icon and
            // a proposed or resolved status. Otherwise the title is red, the paths grey, the icon
            // unresolved, and the second path line shows the double-click prompt.
            string pwFilename = link.PathPWMoniker;

            Bitmap bitmap;
            string statusText;
             
            SolidBrush statusBrush = m_systemWindowTextBrush;
            SolidBrush backgroundBrush = m_systemWindowBrush;
            if (null != pwFilename)
            {
                statusText = link.IsAutoResolved ? m_linkProposedText : m_linkResolvedText;
                titleBrush = m_greenBrush;
                sourcePathBrush = m_systemWindowTextBrush;

                bitmap = m_bmpLinkResolved;
            }
            else
            {
                statusText = m_linkUnresolvedText;
                pwFilename = m_doubleClickToSelectText;
                titleBrush = m_redBrush;                
                sourcePathBrush = m_greyBrush;

                bitmap = m_bmpLinkUnresolved;
            }

            // Selection overrides the background and every text colour with the system highlight
            // pair.
            if (0 != (e.State & DrawItemState.Selected))
            {
                backgroundBrush = m_systemHighlightBrush;
                statusBrush = m_systemHighlightTextBrush;
                titleBrush = m_systemHighlightTextBrush;
                sourcePathBrush = m_systemHighlightTextBrush;
            }

            Rectangle rctBackground = e.Bounds;
            e.Graphics.FillRectangle(backgroundBrush, rctBackground);


            Rectangle rct;
            Rectangle rct2;

            Rectangle rctSeparatorTop = e.Bounds;
            Rectangle rctSeparatorBottom = e.Bounds;
            Rectangle rctSeparatorLeft = e.Bounds;
            Rectangle rctSeparatorRight = e.Bounds;

            // Each row draws a line only along its top; the last row also draws one along its
            // bottom, so the list is closed off below.
            e.Graphics.DrawLine(m_separatorPen, rctSeparatorLeft.X, rctSeparatorTop.Y, rctSeparatorRight.Right, rctSeparatorTop.Y);

            int lastItemIndex = this.Items.Count - 1;
            if (e.Index == lastItemIndex)
            {
                rct = e.Bounds;
                rct2 = e.Bounds;
                Rectangle rct3 = e.Bounds;
                Rectangle rct4 = e.Bounds;
                e.Graphics.DrawLine(m_separatorPen, rct3.X, rct3.Bottom, rct4.Right, rct.Bottom);
            }

            DrawBrowseButtonByLinkIndex(e);

            rct = GetStatusIconRectangleByLinkIndex(e.Index);
            e.Graphics.DrawImage(bitmap, rct);

            Color color = titleBrush.Color;
            rct = GetTitleRectangleByLinkIndex(e.Index);
            // The name uses the slightly larger title font; both path lines use the regular font.
            TextRenderer.DrawText(e.Graphics, link.Name, m_titleFont, rct, color, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            Color color2 = statusBrush.Color;
            Rectangle rct5 = GetStatusRectangleByLinkIndex(e.Index);
            TextRenderer.DrawText(e.Graphics, statusText, m_titleFont, rct5, color2, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            Color color4 = sourcePathBrush.Color;
            rct2 = GetPathFilesystemRectangleByLinkIndex(e.Index);
            TextRenderer.DrawText(e.Graphics, link.PathFilesystem, m_regularFont, rct2, color4, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            Color color3 = sourcePathBrush.Color;
            Rectangle rct6 = GetPathPWMonikerRectangleByLinkIndex(e.Index);
            // pwFilename is either the moniker of a resolved link or the double-click prompt.
            TextRenderer.DrawText(e.Graphics, pwFilename, m_regularFont, rct6, color3, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            e.DrawFocusRectangle();
        }

        /// <summary>
        /// A full repaint is needed because each button's X depends on the row width.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            Invalidate();
            Update();
        }

        /// <summary>
        /// Passes the pointer to InvalidateTooltip, then tracks hover: over a row's button it
        /// hovers that button, elsewhere on a row it unhovers, and off all rows it clears whichever
        /// button is hot.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            InvalidateTooltip(e.Location);

            Point mousePoint = e.Location;
            int index = IndexFromPoint(mousePoint);

            if (-1 != index)
            {
                Rectangle rct = GetButtonRectangleByLinkIndex(index);
                Point point4 = e.Location;
                if (IsPointInRectangle(point4, rct))
                {
                    HoverLinkButton(index);
                }
                else
                {
                    UnhoverLinkButton(index);
                }
            }
            else
            {
                UnhoverLinkButton(m_linkIndexOfCurrentButton);
            }
        }

        /// <summary>
        /// Any left press on a row sets m_isDown, but only a press over the button repaints it, and
        /// it draws as Pressed only if OnMouseMove has already made it the tracked button.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (MouseButtons.Left == e.Button)
            {
                Point point = e.Location;
                int index = IndexFromPoint(point);

                if (-1 != index)
                {
                    m_isDown = true;

                    Rectangle rct = GetButtonRectangleByLinkIndex(index);
                    Point point2 = e.Location;
                    if (IsPointInRectangle(point2, rct))
                    {
                        InvalidateLinkButton(index);
                    }
                }
            }
        }

        /// <summary>
        /// The hover index is cleared after the repaint and before the event is raised. The event
        /// fires on any left release over a button, even if the press started elsewhere.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (MouseButtons.Left == e.Button)
            {
                Point point = e.Location;
                int index = IndexFromPoint(point);

                if (-1 != index)
                {
                    m_isDown = false;

                    Rectangle rct = GetButtonRectangleByLinkIndex(index);
                    Point point2 = e.Location;
                    if (IsPointInRectangle(point2, rct))
                    {
                        InvalidateLinkButton(index);

                        m_linkIndexOfCurrentButton = -1;
                        RaiseOnLinkButtonClick();
                    }
                }
            }
        }

        /// <summary>
        /// Leaving the control cancels any press and clears the hover, so no button stays hot or
        /// pressed.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e)
        {
            m_isDown = false;
            UnhoverLinkButton(m_linkIndexOfCurrentButton);
        }

        /// <summary>
        /// Repaints every row so that the focus-dependent button look (Default) is redrawn.
        /// </summary>
        protected override void OnGotFocus(EventArgs e)
        {
            Refresh();
        }

        /// <summary>
        /// Each key restarts the timer, so the prefix survives while keys arrive less than 900 ms
        /// apart. When every typed character is the same, as after 'a','a', the key is left
        /// unchanged and no search runs. Otherwise the key char is cleared and FindString selects
        /// the first match, so 'r' then 'e' searches for "re".
        /// </summary>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            this.timerKeyNavigation.Stop();
            this.timerKeyNavigation.Start();

            if (char.IsLetterOrDigit(e.KeyChar))
            {
                m_currentNavigationText += e.KeyChar;
                if (!m_currentNavigationText.Equals(new string(e.KeyChar, m_currentNavigationText.Length)))
                {
                    e.KeyChar = '\0';
                    int index = FindString(m_currentNavigationText);
                    if (-1 != index)
                    {
                        SelectedIndex = index;
                    }
                }
            }
        }

        /// <summary>
        /// Fires after a pause in typing and starts a fresh search prefix.
        /// </summary>
        protected void timerKeyNavigation_Tick(object sender, EventArgs e)
        {
            m_currentNavigationText = "";
        }
        #endregion

        #region Interface implementation
        /// <summary>
        /// Sets fixed owner-drawn rows 4.55 font heights tall (72 pixels for a 16-pixel font),
        /// double buffering, the type-ahead timer, the fonts and padding and the icons, caches the
        /// localized texts, and resets all tracking indices to -1.
        /// </summary>
        public void Initialize(ToolTip toolTip)
        {
            DrawMode = DrawMode.OwnerDrawFixed;
            ItemHeight = (int)(Font.Height * 4.55f);
            SetStyle(ControlStyles.DoubleBuffer | ControlStyles.OptimizedDoubleBuffer, true);

            timerKeyNavigation = new System.Windows.Forms.Timer();
            timerKeyNavigation.Interval = NAVIGATION_RESET_TIME_MS;
            timerKeyNavigation.Tick += new EventHandler(timerKeyNavigation_Tick);
            m_currentNavigationText = "";

            // Create a new fonts
            m_titleFont = new Font(Font.Name, Font.Size + 0.5f, FontStyle.Regular);
            m_regularFont = new Font(Font.Name, Font.Size, FontStyle.Regular);

            // For example, Font.Height 16 gives (int)(16 * 1.55 * 0.25) = (int)6.2 = 6.
            m_horizontalSpace = (int)(Font.Height * 1.55f * 0.25f);

            string dllLocation = Assembly.GetExecutingAssembly().Location;
            string dllFilenameWithoutExtension = Path.GetFileNameWithoutExtension(dllLocation);
            // The pack URI names this assembly by its file name without extension, so the icon
            // paths resolve inside the component that is running.
            string uriBase = string.Format("pack://application:,,,/{0};component/", dllFilenameWithoutExtension);
            // load status icons from resources
            m_bmpLinkResolved = RevitUI.GetBitmapFromResources(uriBase + Constants.LinkResolvedImage + Constants.PNGExtension);
            m_bmpLinkUnresolved = RevitUI.GetBitmapFromResources(uriBase + Constants.LinkUnresolvedImage + Constants.PNGExtension);
            m_bmpLinkProposed = RevitUI.GetBitmapFromResources(uriBase + Constants.LinkResolvedImage + Constants.PNGExtension);

            m_linkResolvedText = LocalizedStrings.LinkResolved;
            m_linkUnresolvedText = LocalizedStrings.LinkUnresolved;
            m_linkProposedText = LocalizedStrings.LinkProposed;
            m_doubleClickToSelectText = LocalizedStrings.DoubleClickToSelectLink;

            m_linkIndexOfCurrentButton = -1;
            m_linkToInvalidate = -1;
            m_isDown = false;
            m_currentHoveredLinkIndex = -1;
            m_currentHoveredLinkPartIndex = -1;
            m_toolTip = toolTip;
        }
        #endregion

        #region public functions
        /// <summary>
        /// Replaces all rows with the given links in order; a null list throws at the foreach after
        /// Items has already been cleared.
        /// </summary>
        public void AddLinks(List<Link> links)
        {
            Items.Clear();
            foreach (Link link in links)
            {
                Items.Add(link);
            }
        }
        #endregion

        #region events
        public event LinkButtonEventHandler OnLinkButtonClick;

        /// <summary>
        /// The handler is copied to a local before the null check, so an unsubscribe between the
        /// check and the call cannot leave it null.
        /// </summary>
        protected void RaiseOnLinkButtonClick()
        {
            LinkButtonEventHandler handler = OnLinkButtonClick;
            if (handler != null)
            {
                handler();
            }
        }
        #endregion
    }
}
