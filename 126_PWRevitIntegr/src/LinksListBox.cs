/*
 * Shows Link objects as owner-drawn rows in a list box, each with a status icon and text, the link
 * name, its filesystem path, its storage moniker path and a "..." browse button. Initialize must
 * run before any painting or typing, because it creates the fonts, bitmaps, localized texts and
 * key timer that the drawing and key handling use. Mouse handlers track which row's button is hot
 * or pressed through m_linkIndexOfCurrentButton and m_isDown. They repaint just that button
 * through InvalidateLinkButton, which puts OnDrawItem into a button-only mode for one synchronous
 * paint, and they raise OnLinkButtonClick on a left-button release inside the button.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Drawing;
using BRApi.Windows;
using PWApp;
using System.Reflection;
using System.IO;
using DS = PWRevitIntegr.DocStorageData;

namespace PWRevitIntegr
{
    public partial class LinksListBox : ListBox
    {
        /// <summary>
        /// Static brushes and pen are shared by every instance; the system colours are read once
        /// when the type is first used, so later theme changes are not picked up.
        /// </summary>
        static SolidBrush m_redBrush = new SolidBrush(Color.FromArgb(213, 0, 0));
        static SolidBrush m_greenBrush = new SolidBrush(Color.FromArgb(0, 153, 0));
        static SolidBrush m_greyBrush = new SolidBrush(Color.FromArgb(174, 174, 174));
        static SolidBrush m_systemHighlightBrush = new SolidBrush(SystemColors.Highlight);
        static SolidBrush m_systemHighlightTextBrush = new SolidBrush(SystemColors.HighlightText);
        static SolidBrush m_systemWindowBrush = new SolidBrush(SystemColors.Window);
        static SolidBrush m_systemWindowTextBrush = new SolidBrush(SystemColors.WindowText);
        static Pen m_separatorPen = new Pen(Color.FromArgb(233, 234, 235));
        ToolTip m_toolTip = null;
        Font m_titleFont;
        Font m_regularFont;
        Bitmap m_bmpLinkResolved;
        Bitmap m_bmpLinkUnresolved;
        Bitmap m_bmpLinkProposed;

        string m_linkResolvedText;
        string m_linkUnresolvedText;
        string m_linkProposedText;
        string m_doubleClickToSelectText;

        int m_currentHoveredLinkIndex;
        int m_currentHoveredLinkPartIndex;
        /// <summary>
        /// Row whose "..." button is drawn hot or pressed; -1 means no row.
        /// </summary>
        int m_linkIndexOfCurrentButton;
        /// <summary>
        /// Row being repainted in button-only mode during InvalidateLinkButton; -1 means OnDrawItem
        /// paints whole rows.
        /// </summary>
        int m_linkToInvalidate;
        /// <summary>
        /// True between a left-button press and its release or the mouse leaving; picks Pressed
        /// over Hot for the tracked row.
        /// </summary>
        bool m_isDown;
        /// <summary>
        /// Spacing unit derived from the font in Initialize and used as both X and Y offset; with
        /// Font.Height 13 it is (int)(13*1.55*0.25) = 5.
        /// </summary>
        int m_horizontalSpace;

        /// <summary>
        /// Type-ahead state: characters typed within 900 ms of each other build a prefix for
        /// FindString, and the timer clears it.
        /// </summary>
        private System.Windows.Forms.Timer timerKeyNavigation;
        private String m_currentNavigationText;

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// Check if point belongs to rectangle
        /// </summary>
        //--------------------------------------------------------------------------------------------
        bool IsPointInRectangle(Point point, Rectangle rectangle)
        {
            // Comparisons are strict, so a point on the rectangle's edge counts as outside.
            if (point.X > rectangle.X && point.X < rectangle.X + rectangle.Width && point.Y > rectangle.Y && point.Y < rectangle.Y + rectangle.Height)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Get button rectangle associated to the Link of passed index
        /// </summary>
        private Rectangle GetButtonRectangleByLinkIndex(int index)
        {
            var itmRect = GetItemRectangle(index);
            // Subtracting a negative amount moves the button down: with spacing 5, (int)(5*-2.5)
            // is -12, so Y grows by 12.
            itmRect.Y -= (int)(m_horizontalSpace * -2.5);

            long lResult = (int)(this.Font.Height * 3.7f);
            // Button is right-aligned against the item width; with Font.Height 13 it starts 48 px
            // from the right edge, is 35 px wide and 22 px high, inside a 59 px row.
            itmRect.X = itmRect.Width - (int)lResult;
            itmRect.Width = (int)(this.Font.Height * 2.7f);
            itmRect.Height = (int)(this.Font.Height * 1.75F);

            return itmRect;
        }

        /// <summary>
        /// Get status rectangle (bitmap + text) associated to the Link of Item index
        /// </summary>
        private System.Drawing.Rectangle GetStatusRectangleByLinkIndex(int index)
        {
            var itmStatusIconRec = GetStatusIconRectangleByLinkIndex(index);
            var statusText = GetStatusByLinkIndex(index);
            // Status text is measured with the title font so the rectangle fits the drawn text
            // exactly.
            var s = TextRenderer.MeasureText(statusText, m_titleFont);
            var itmTextRec = GetTitleRectangleByLinkIndex(index);
            // Status text sits immediately to the right of the title rectangle.
            itmTextRec.X = itmTextRec.X + itmTextRec.Width ;
            itmTextRec.Width = s.Width;
            itmTextRec.Height = s.Height;

            return itmTextRec;
        }

        /// <summary>
        /// Get status rectangle associated to the Link of Item index
        /// </summary>
        private System.Drawing.Rectangle GetStatusIconRectangleByLinkIndex(int index)
        {
            var itmRec = GetItemRectangle(index);
            itmRec.Y += m_horizontalSpace;

            // Icon is inset by the spacing unit plus 2 px and is a square one title-font height
            // plus 2 px on each side.
            itmRec.X += m_horizontalSpace;
            itmRec.X += 2;

            itmRec.Width = m_titleFont.Height + 2;
            itmRec.Height = m_titleFont.Height + 2;

            return itmRec;
        }

        /// <summary>
        ///  Get the status text of the Link of Item index
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        private string GetStatusByLinkIndex(int index)
        {
            // Status is chosen from PathPW, while OnDrawItem chooses from PathPWMoniker.
            var link = (Link)this.Items[index];
            if (null == link)
            {
                return null;
            }
            string statusText;
            if (null == link.PathPW)
            {
                statusText = m_linkUnresolvedText;
            }
            else
            {
                statusText = link.IsAutoResolved ? m_linkProposedText : m_linkResolvedText;
            }
            return statusText;
        }

        /// <summary>
        /// Request the LinkViewer to redraw the button of Item index
        /// </summary>
        private void InvalidateLinkButton(int index)
        {
            // Flag is set before Invalidate and Update so that the synchronous paint Update forces
            // runs OnDrawItem in button-only mode; clearing it afterwards lets later paints draw
            // full rows.
            var rect = GetButtonRectangleByLinkIndex(index);
            m_linkToInvalidate = index;
            this.Invalidate(rect);
            this.Update();
            m_linkToInvalidate = -1;
        }

        /// <summary>
        /// Simulate the hover of a LinkViewer button
        /// </summary>
        private void HoverLinkButton(int index)
        {
            // Only a change of row does work: the old button is returned to normal first, then the
            // new row is recorded and redrawn hot.
            int indexOld = m_linkIndexOfCurrentButton;
            if (index != indexOld)
            {
                UnhoverLinkButton(indexOld);
                m_linkIndexOfCurrentButton = index;
                InvalidateLinkButton(index);
            }
        }

        /// <summary>
        /// Simulate the unhover of a LinkViewer button
        /// </summary>
        private void UnhoverLinkButton(int index)
        {
            var indexOld = m_linkIndexOfCurrentButton;
            if (-1 != indexOld)
            {
                // Tracking is cleared before redrawing so DrawBrowseButtonByLinkIndex no longer
                // picks Hot or Pressed for that row.
                m_linkIndexOfCurrentButton = -1;

                if (index != indexOld)
                {
                    // Both the previously tracked row and the given row are redrawn, so a stale
                    // hot button elsewhere is reset too.
                    InvalidateLinkButton(indexOld);
                }
                InvalidateLinkButton(index);
            }
        }

        /// <summary>
        /// Draw the LinkViewer button of Item index. Support for Aero theme. 
        /// </summary>
        private void DrawBrowseButtonByLinkIndex(DrawItemEventArgs e)
        {
            if (0 != this.Items.Count)
            {
                var buttonRec = GetButtonRectangleByLinkIndex(e.Index);
                var mousePos = this.PointToClient(Control.MousePosition);

                var pbs = System.Windows.Forms.VisualStyles.PushButtonState.Normal;

                // State precedence: Normal, then Default for the focused row, then Hot or Pressed
                // for the tracked row, overriding focus.
                pbs = ((e.State & DrawItemState.Focus) == 0) ? pbs : System.Windows.Forms.VisualStyles.PushButtonState.Default;
                if (e.Index == m_linkIndexOfCurrentButton)
                {
                    pbs = (m_isDown == false) ? System.Windows.Forms.VisualStyles.PushButtonState.Hot : System.Windows.Forms.VisualStyles.PushButtonState.Pressed;
                }

                // Selected rows get the highlight fill behind the button so the area around it
                // matches the row background.
                if ((e.State & DrawItemState.Selected) != 0)
                    e.Graphics.FillRectangle(m_systemHighlightBrush, buttonRec);

                System.Windows.Forms.ButtonRenderer.DrawButton(e.Graphics, buttonRec, "...", this.Font, false, pbs);
            }
        }

        /// <summary>
        /// Draw the contents of the LinkViewer item (LinkViewer.Item= link name) passed into DrawItem event args. Owner draw implementation.
        /// </summary>
        //--------------------------------------------------------------------------------------------
        protected override void OnDrawItem(System.Windows.Forms.DrawItemEventArgs e)
        {
            Link item = null;

            // invalidated click on button 
            if (-1 != m_linkToInvalidate)
            {
                // In button-only mode every row except the target is skipped, so the clipped
                // repaint never erases row contents.
                if (m_linkToInvalidate == e.Index)
                {
                    this.DrawBrowseButtonByLinkIndex(e);
                }
                return;
            }

            // The background is drawn before the cast, so a row whose item cannot be read as a
            // Link is left blank.
            e.DrawBackground();

            // get back link data
            try
            {
                item = (Link)this.Items[e.Index];
            }
            catch (Exception exception)
            {
                return;
            }

            var pwMoniker = item.PathPWMoniker;
            var baseLinkName = item.Name;
            Bitmap imgProp;
            String statusText;
            SolidBrush statusBrush;
            SolidBrush monikerBrush;
            SolidBrush txtBrush = m_systemWindowTextBrush;
            SolidBrush backBrush = m_systemWindowBrush;

            //Status symbol and color.
            if (pwMoniker != null)
            {
                // A moniker means resolved: green status, with "proposed" wording when the link
                // was auto-resolved.
                statusText = item.IsAutoResolved ? m_linkProposedText : m_linkResolvedText;
                statusBrush = m_greenBrush;
                monikerBrush = m_systemWindowTextBrush;
                imgProp = m_bmpLinkResolved;
            }
            else
            {
                statusText = m_linkUnresolvedText;
                // With no moniker, the moniker slot shows the double-click hint in grey instead of
                // a path.
                pwMoniker = m_doubleClickToSelectText;
                statusBrush = m_redBrush;
                monikerBrush = m_greyBrush;
                imgProp = m_bmpLinkUnresolved;
            }

            // Selection overrides every text colour with the highlight text colour so all text
            // stays readable on the highlight fill.
            if ((e.State & DrawItemState.Selected) != 0)
            {
                backBrush = m_systemHighlightBrush;
                txtBrush = m_systemHighlightTextBrush;

                statusBrush = m_systemHighlightTextBrush;
                monikerBrush = m_systemHighlightTextBrush;
            }

            //Drawing rectangles.
            var bounds = e.Bounds;
            e.Graphics.FillRectangle(backBrush, e.Bounds);

            var borderBounds = e.Bounds;
            bounds = e.Bounds;
            bounds.Height -= 1;
            bounds.Width -= 1;
            // Separator along the top of each row; the last row also gets one along its bottom so
            // the list is closed off.
            e.Graphics.DrawLine(m_separatorPen, borderBounds.X, borderBounds.Y, borderBounds.Right, bounds.Y);

            if (e.Index == this.Items.Count - 1)
            {
                bounds = e.Bounds;
                borderBounds = e.Bounds;
                e.Graphics.DrawLine(m_separatorPen, bounds.X, bounds.Bottom, borderBounds.Right, bounds.Bottom);
            }

            DrawBrowseButtonByLinkIndex(e);

            var imgBounds = GetStatusIconRectangleByLinkIndex(e.Index);
            e.Graphics.DrawImage(imgProp, imgBounds);

            Rectangle r;
            var color = statusBrush.Color;

            var bounds1 = GetStatusRectangleByLinkIndex(e.Index);
            TextRenderer.DrawText(e.Graphics, statusText, m_titleFont, bounds1, color, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            // Link name is drawn in the status colour, so it turns green or red with the
            // resolution state.
            r = GetTitleRectangleByLinkIndex(e.Index);
            color = statusBrush.Color;
            TextRenderer.DrawText(e.Graphics, baseLinkName, m_titleFont, r, color, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            //Editor path
            color = txtBrush.Color;
            r = GetPathFilesystemRectangleByLinkIndex(e.Index);
            TextRenderer.DrawText(e.Graphics, item.PathFilesystem, m_regularFont, r, color, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            //Storage path
            color = monikerBrush.Color;
            r = GetPathPWMonikerRectangleByLinkIndex(e.Index);
            TextRenderer.DrawText(e.Graphics, pwMoniker, m_regularFont, r, color, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);

            // Focus rectangle is drawn last so it sits above the row contents.
            e.DrawFocusRectangle();
        }

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// Re-draw control when resized.
        /// </summary>
        //--------------------------------------------------------------------------------------------
        protected override void OnResize(EventArgs e)
        {
            // Full repaint because the button position is computed from the item width.
            this.Invalidate();
            this.Update();
        }

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// Events started when mouse is over the control (e.g. move, hover, etc.)
        /// </summary>
        //--------------------------------------------------------------------------------------------
        protected override void OnMouseMove(MouseEventArgs e)
        {
            var p = e.Location;
            // Tooltip is updated for every move, before the row checks, including over empty
            // space.
            InvalidateTooltip(p);

            // IndexFromPoint gives -1 when no row is under the pointer.
            var itemIndex = IndexFromPoint(e.Location);

            // the mouse is not hovering the [...] button if is -1 (empty list) or into textbox area
            if (-1 == itemIndex)
            {
                UnhoverLinkButton(m_linkIndexOfCurrentButton);
                return;
            }

            var browseButtonRectangle = GetButtonRectangleByLinkIndex(itemIndex);

            if (IsPointInRectangle(e.Location, browseButtonRectangle))
            {
                HoverLinkButton(itemIndex);
            }
            else
            {
                // Outside the button, the tracked button is cleared and both it and this row are
                // redrawn.
                UnhoverLinkButton(itemIndex);
            }
        }

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// Show the shining effect when button is pressed
        /// </summary>
        //--------------------------------------------------------------------------------------------
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (MouseButtons.Left != e.Button)
                return;

            var itemIndex = IndexFromPoint(e.Location);

            // the mouse is not hovering the [...] button if is -1 (empty list) or into textbox area
            if (-1 == itemIndex)
                return;

            // Press is recorded for any row; the button shows Pressed only when it is also the
            // tracked hot row.
            m_isDown = true;
            var browseButtonRectangle = GetButtonRectangleByLinkIndex(itemIndex);
            if (IsPointInRectangle(e.Location, browseButtonRectangle))
            {
                InvalidateLinkButton(itemIndex);
            }
        }

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// Handle click on [...] button
        /// </summary>
        //--------------------------------------------------------------------------------------------
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (MouseButtons.Left != e.Button)
                return;

            var itemIndex = IndexFromPoint(e.Location);

            // the mouse is not hovering the [...] button if is -1 (empty list) or into textbox area
            if (-1 == itemIndex)
                return;

            // Release clears the press even outside the button, but the click fires only when the
            // pointer is inside the button rectangle.
            m_isDown = false;
            var browseButtonRectangle = GetButtonRectangleByLinkIndex(itemIndex);
            if (IsPointInRectangle(e.Location, browseButtonRectangle))
            {
                // Redrawn while still tracked and no longer pressed, so it shows Hot; tracking is
                // dropped after, so the next move has to hover it again.
                InvalidateLinkButton(itemIndex);
                m_linkIndexOfCurrentButton = -1;
                // Handler is copied to a local before the null check so an unsubscribe between
                // check and call cannot leave it null; the event carries no arguments.
                var handler = OnLinkButtonClick;
                if (handler != null)
                    handler();
            }
        }

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// [...] button must go back to previous state.
        /// </summary>
        //--------------------------------------------------------------------------------------------
        protected override void OnMouseLeave(EventArgs e)
        {
            // Leaving the control cancels any press and returns the tracked button to normal.
            m_isDown = false;
            UnhoverLinkButton(m_linkIndexOfCurrentButton);
        }

        protected override void OnGotFocus(System.EventArgs e)
        {
            // Full repaint so the focused row's button switches to the Default state.
            base.Refresh();
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            // Restarting the timer on every key keeps the typed prefix alive until 900 ms pass
            // with no key.
            timerKeyNavigation.Stop();
            timerKeyNavigation.Start();

            if (Char.IsLetterOrDigit(e.KeyChar))
            {
                m_currentNavigationText += e.KeyChar;

                // When all typed characters are the same, e.g. "aaa", the key is left unchanged
                // for default list handling; a mixed prefix such as "ab" suppresses the key and
                // selects the first item FindString matches.
                if (!m_currentNavigationText.Equals(new String(e.KeyChar, m_currentNavigationText.Length)))
                {
                    e.KeyChar = '\0';
                    int i = FindString(m_currentNavigationText);
                    if (-1 != i)
                        this.SelectedIndex = i;
                }

            }
        }

        protected void timerKeyNavigation_Tick(object sender, EventArgs e)
        {
            m_currentNavigationText = "";
        }

        /// <summary>
        /// Must be called once before the control paints or receives keys, since it creates fonts,
        /// bitmaps, texts and the timer.
        /// </summary>
        public void Initialize(System.Windows.Forms.ToolTip toolTip)
        {
            this.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            // Row height scales with the font: Font.Height 13 gives (int)(13*4.55) = 59 px, which
            // holds the three text lines and the button.
            this.ItemHeight = (int)(this.Font.Height * 4.55f);

            // set up double buffer paint mode
            this.SetStyle(ControlStyles.DoubleBuffer | ControlStyles.OptimizedDoubleBuffer, true);

            timerKeyNavigation = new System.Windows.Forms.Timer();
            timerKeyNavigation.Interval = 900;
            timerKeyNavigation.Tick += new EventHandler(timerKeyNavigation_Tick);
            m_currentNavigationText = "";

            // Title font is half a point larger than the control font; the regular font copies the
            // control font's family and size.
            m_titleFont = new System.Drawing.Font(this.Font.Name, this.Font.Size + 0.5f, System.Drawing.FontStyle.Regular);
            m_regularFont = new System.Drawing.Font(this.Font.Name, this.Font.Size, System.Drawing.FontStyle.Regular);

            this.m_horizontalSpace = (int)(this.Font.Height * 1.55 * 0.25f);

            //Icons
            //Make sure Build Action for .png file is "Resource"
            var assemblyLocation = Assembly.GetExecutingAssembly().Location;
            // Builds a WPF pack URI naming this assembly, so images are loaded as resources
            // embedded in it.
            String baseUri = String.Format("pack://application:,,,/{0};component/", Path.GetFileNameWithoutExtension(assemblyLocation));
            m_bmpLinkResolved = RevitUI.GetBitmapFromResources(baseUri + Constants.LinkResolvedImage + Constants.PNGExtension);
            m_bmpLinkUnresolved = RevitUI.GetBitmapFromResources(baseUri + Constants.LinkUnresolvedImage + Constants.PNGExtension);
            // Proposed bitmap is loaded from the resolved image name, so both look the same.
            m_bmpLinkProposed = RevitUI.GetBitmapFromResources(baseUri + Constants.LinkResolvedImage + Constants.PNGExtension);

            m_linkResolvedText = DS.LocalizedStrings.LinkResolved;
            m_linkUnresolvedText = DS.LocalizedStrings.LinkUnresolved;
            m_linkProposedText = DS.LocalizedStrings.LinkProposed;
            m_doubleClickToSelectText = DS.LocalizedStrings.DoubleClickToSelectLink;

            // -1 sentinels mean no tracked button and no button-only repaint, which OnDrawItem and
            // the mouse handlers depend on.
            m_linkIndexOfCurrentButton = -1;
            m_linkToInvalidate = -1;
            m_isDown = false;

            m_currentHoveredLinkIndex = -1;
            m_currentHoveredLinkPartIndex = -1;

            m_toolTip = toolTip;
        }

        public void AddLinks(List<Link> links)
        {
            // Replaces the whole content; links are added in list order, so row indexes follow the
            // list's indexes.
            this.Items.Clear();
            foreach (Link link in links)
            {
                this.Items.Add(link);
            }
        }

        //--------------------------------------------------------------------------------------------
        /// <summary>
        /// event raised when click on the [...] button
        /// </summary>
        //--------------------------------------------------------------------------------------------
        public event LinkButtonEventHandler OnLinkButtonClick;

    }//class LinksListBox

}//namespace
