using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.Drawing;

namespace PWRevitIntegr
{
	public partial class LinksListBox : ListBox
	{
		#region Private Members

		private ToolTip m_toolTip;
		private Font m_titleFont = null;
		private Font m_regularFont = null;
		private static SolidBrush m_redBrush = new SolidBrush(Color.FromArgb(213, 0, 0));
		private static SolidBrush m_greenBrush = new SolidBrush(Color.FromArgb(0, 153, 0));
		private static SolidBrush m_greyBrush = new SolidBrush(Color.FromArgb(174, 174, 174));
		private static SolidBrush m_systemHighlightBrush = new SolidBrush(SystemColors.Highlight);
		private static SolidBrush m_systemHighlightTextBrush = new SolidBrush(SystemColors.HighlightText);
		private static SolidBrush m_systemWindowBrush = new SolidBrush(SystemColors.Window);
		private static SolidBrush m_systemWindowTextBrush = new SolidBrush(SystemColors.WindowText);
		private static Pen m_separatorPen = new Pen(Color.FromArgb(233, 234, 235));
		private Bitmap m_bmpLinkResolved = null;
		private Bitmap m_bmpLinkUnresolved = null;
		private Bitmap m_bmpLinkProposed = null;
		private string m_linkResolvedText = "";
		private string m_linkUnresolvedText = "";
		private string m_linkProposedText = "";
		private string m_doubleClickToSelectText = "";
		private int m_currentHoveredLinkIndex = -1;
		private int m_currentHoveredLinkPartIndex = -1;
		private int m_linkIndexOfCurrentButton = -1;
		private int m_linkToInvalidate = -1;
		private bool m_isDown = false;
		private int m_horizontalSpace = 0;
		private Timer timerKeyNavigation;
		private string m_currentNavigationText = "";

		#endregion

		#region Private Methods

		/// <summary>
		/// Finds whether a point is in a rectangle.
		/// </summary>
		/// <param name="point">The point.</param>
		/// <param name="rectangle">The rectangle.</param>
		/// <returns>True if the point is in the rectangle, False otherwise.</returns>
		private bool IsPointInRectangle(Point point, Rectangle rectangle)
		{
			return (point.X > rectangle.X && point.X < rectangle.X + rectangle.Width 
										  && point.Y > rectangle.Y && point.Y < rectangle.Y + rectangle.Height);
		}

		/// <summary>
		/// Returns the rectangle for the button by link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private Rectangle GetButtonRectangleByLinkIndex(int index)
		{
			Rectangle rect;
			int s;

			rect = GetItemRectangle(index);
			rect.Y -= (int)(m_horizontalSpace * -2.5);
			s = (int)(Font.Height * 3.7);
			rect.X = rect.Width - s;
			rect.Width = (int)(Font.Height * 2.7);
			rect.Height = (int)(Font.Height * 1.75);
			return rect;
		}

		/// <summary>
		/// Returns the rectangle for the status string by link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private Rectangle GetStatusRectangleByLinkIndex(int index)
		{
			Rectangle rect;
			Rectangle titleRect;
			Size sz;

			// Get the status icon rectangle
			GetStatusIconRectangleByLinkIndex(index);

			// Get the proper title rectangle
			sz = System.Windows.Forms.TextRenderer.MeasureText(GetStatusByLinkIndex(index), m_titleFont);
			titleRect = GetTitleRectangleByLinkIndex(index, 0);
			rect = titleRect;
			rect.X = titleRect.X + titleRect.Width;
			rect.Width = sz.Width;
			rect.Height = sz.Height;
			return rect;
		}

		/// <summary>
		/// Returns the status icon rectangle by link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private Rectangle GetStatusIconRectangleByLinkIndex(int index)
		{
			Rectangle rect;

			// Get the status icon rectangle
			rect = GetItemRectangle(index);
			rect.Y += m_horizontalSpace;
			rect.X += m_horizontalSpace + 2;
			rect.Width = m_titleFont.Height + 2;
			rect.Height = m_titleFont.Height + 2;
			return rect;
		}

		/// <summary>
		/// Returns the status text for a given link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private string GetStatusByLinkIndex(int index)
		{
			Link link;
			string title;

			link = (Link)this.Items[index];
			if (link == null)
			{
				return null;
			}

			title = (link.PathPW == null) ? m_linkUnresolvedText : (link.IsAutoResolved) ? m_linkProposedText : m_linkResolvedText;
			return title;
		}

		/// <summary>
		/// Forces the redrawing of the Browse button for a link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private void InvalidateLinkButton(int index)
		{
			Rectangle rect;

			rect = GetButtonRectangleByLinkIndex(index);
			m_linkToInvalidate = index;
			Invalidate(rect);
			Update();
			m_linkToInvalidate = -1;
		}

		/// <summary>
		/// Hovers the Browse button of a link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private void HoverLinkButton(int index)
		{
			int lastHovered;

			lastHovered = m_linkIndexOfCurrentButton;
			if (index != lastHovered)
			{
				UnhoverLinkButton(lastHovered);
				m_linkIndexOfCurrentButton = index;
				InvalidateLinkButton(index);
			}
		}

		/// <summary>
		/// Un-hovers the Browse button of a link index.
		/// </summary>
		/// <param name="index">The link index.</param>
		private void UnhoverLinkButton(int index)
		{
			int lastHovered;

			lastHovered = m_linkIndexOfCurrentButton;
			if (lastHovered != -1)
			{
				m_linkIndexOfCurrentButton = -1;
				if (index != lastHovered)
				{
					InvalidateLinkButton(lastHovered);
				}
				InvalidateLinkButton(index);
			}
		}

		/// <summary>
		/// Draws the Browse button of a link index.
		/// </summary>
		/// <param name="e">The drawing event arguments.</param>
		private void DrawBrowseButtonByLinkIndex(DrawItemEventArgs e)
		{
			PushButtonState state = PushButtonState.Normal;
			Point mouseInClientCoords;

			if (Items.Count == 0)
			{
				return;
			}

			// Get the rectangle
			Rectangle rect = GetButtonRectangleByLinkIndex(e.Index);

			// Get the state
			mouseInClientCoords = MousePosition;
			PointToClient(mouseInClientCoords);
			state = ((e.State & DrawItemState.Focus) == 0) ? PushButtonState.Normal : PushButtonState.Default;
			if (e.Index == m_linkIndexOfCurrentButton)
			{
				state = (m_isDown == false) ? PushButtonState.Hot : PushButtonState.Pressed;
			}

			// Paint the background
			if ((e.State & DrawItemState.Selected) != 0)
			{
				e.Graphics.FillRectangle(m_systemHighlightBrush, rect);
			}

			// Draw the button
			ButtonRenderer.DrawButton(e.Graphics, rect, "...",
												  this.Font, false, state);
		}

		#endregion

		#region Protected Methods

		/// <summary>
		/// Manages the custom drawing of the button.
		/// </summary>
		/// <param name="e">The args.</param>
		protected override void OnDrawItem(DrawItemEventArgs e)
		{
			// Check we actually need to re-draw the item
			if (this.m_linkToInvalidate != -1)
			{
				if (this.m_linkToInvalidate != e.Index)
				{
					return;
				}

				DrawBrowseButtonByLinkIndex(e);
				return;
			}

			e.DrawBackground();

			// Get the link
			Link link = null;
			try
			{
				link = (Link)this.Items[e.Index];
			}
			catch (Exception)
			{
				return;
			}

			// Compose the status
			string proposedOrPersisted = link.PathPWMoniker;
			string status;
			SolidBrush statusBrush, textBrush, textBrushPw, backgroundBrush;
			Bitmap statusImage;

			// Calculate the colors
			string title = link.Name;
			textBrush = m_systemWindowTextBrush;
			textBrushPw = m_systemWindowTextBrush;
			backgroundBrush = m_systemWindowBrush;
			if (proposedOrPersisted == null)
			{
				status = m_linkUnresolvedText;
				proposedOrPersisted = m_doubleClickToSelectText;
				statusBrush = m_redBrush;
				textBrushPw = m_greyBrush;
				statusImage = m_bmpLinkUnresolved;
			}
			else
			{
				status = (link.IsAutoResolved) ? m_linkProposedText : m_linkResolvedText;
				statusBrush = m_greenBrush;
				textBrushPw = m_systemWindowTextBrush;
				statusImage = m_bmpLinkResolved;
			}

			if ((e.State & DrawItemState.Selected) != 0)
			{
				backgroundBrush = m_systemHighlightBrush;
				textBrush = m_systemHighlightTextBrush;
				statusBrush = m_systemHighlightTextBrush;
				textBrushPw = m_systemHighlightTextBrush;
			}

			// Draw the outer-most rect
			Rectangle rect = e.Bounds;
			e.Graphics.FillRectangle(backgroundBrush, rect);

			// Draw borders
			Rectangle recTopLine = e.Bounds;
			Rectangle recRightLine = e.Bounds;
			Rectangle recBottomLine = e.Bounds;
			Rectangle recLeftLine = e.Bounds;
			e.Graphics.DrawLine(m_separatorPen, recTopLine.X, recTopLine.Y, recRightLine.Right, recTopLine.Y);
			int idx = Items.Count - 1;
			if (e.Index == idx)
			{
				e.Graphics.DrawLine(m_separatorPen, recLeftLine.X, recBottomLine.Bottom, recRightLine.Right, recBottomLine.Bottom);
			}

			// Draw the Browse button
			DrawBrowseButtonByLinkIndex(e);

			// Draw the icon
			Rectangle imageRect = GetStatusIconRectangleByLinkIndex(e.Index);
			e.Graphics.DrawImage(statusImage, imageRect);
			
			// Complete the item - Title
			Color textColor = statusBrush.Color;
			Rectangle rectTitle = GetTitleRectangleByLinkIndex(e.Index, 0);
			System.Windows.Forms.TextRenderer.DrawText(e.Graphics, title, m_titleFont, rectTitle, textColor,
													   TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis);

			// Complete the item - Status
			textColor = statusBrush.Color;
			Rectangle rectStatus = GetStatusRectangleByLinkIndex(e.Index);
			System.Windows.Forms.TextRenderer.DrawText(e.Graphics, status, m_titleFont, rectStatus, textColor,
													   TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis);

			// Complete the item - Filesystem path
			textColor = textBrush.Color;
			Rectangle rectPathFilesystem = GetPathFilesystemRectangleByLinkIndex(e.Index, 0);
			System.Windows.Forms.TextRenderer.DrawText(e.Graphics, link.PathFilesystem, m_regularFont, rectPathFilesystem, textColor,
													   TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis);

			// Paint the PW path string
			textColor = textBrushPw.Color;
			Rectangle rectPathPw = GetPathPWMonikerRectangleByLinkIndex(e.Index, 0);
			System.Windows.Forms.TextRenderer.DrawText(e.Graphics, proposedOrPersisted, m_regularFont, rectPathPw, textColor,
													   TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis);

			// Paint the focus rect
			e.DrawFocusRectangle();

		}

		/// <summary>
		/// Manages the resizing of the control.
		/// </summary>
		protected override void OnResize(EventArgs e)
		{
			Invalidate();
			Update();
		}

		/// <summary>
		/// Tracks the mouse for the link button state.
		/// </summary>
		/// <param name="e">Event data.</param>
		protected override void OnMouseMove(MouseEventArgs e)
		{
			int idx;

			// Tracks the mouse for the button state
			Point p = e.Location;
			InvalidateTooltip(p);
			p = e.Location;
			idx = IndexFromPoint(p);
			if (idx == -1)
			{
				UnhoverLinkButton(m_linkIndexOfCurrentButton);
			}
			else
			{
				Rectangle rect = GetButtonRectangleByLinkIndex(idx);
				Point mouse = e.Location;
				if (IsPointInRectangle(mouse, rect))
				{
					HoverLinkButton(idx);
				}
				else
				{
					UnhoverLinkButton(idx);
				}
			}
		}

		/// <summary>
		/// Tracks the mouse for the link button state.
		/// </summary>
		/// <param name="e">Event data.</param>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			int idx;
			
			// Tracks the mouse for the button state
			if (e.Button == MouseButtons.Left)
			{
				Point p = e.Location;
				idx = IndexFromPoint(p);
				if (idx != -1)
				{
					m_isDown = true;
					Rectangle rect = GetButtonRectangleByLinkIndex(idx);
					Point mouse = e.Location;
					if (IsPointInRectangle(mouse, rect))
					{
						this.InvalidateLinkButton(idx);
					}
				}
			}
		}

		/// <summary>
		/// Triggers when the link button is clicked.
		/// </summary>
		/// <param name="e">Event data.</param>
		protected override void OnMouseUp(MouseEventArgs e)
		{
			int index;
			
			// Tracks the mouse for the button state
			if (e.Button == MouseButtons.Left)
			{
				Point p = e.Location;
				index = IndexFromPoint(p);
				if (index != -1)
				{
					m_isDown = false;
					Rectangle rect = GetButtonRectangleByLinkIndex(index);
					Point mouse = e.Location;
					if (IsPointInRectangle(mouse, rect))
					{
						InvalidateLinkButton(index);
						m_linkIndexOfCurrentButton = -1;
						raise_OnLinkButtonClick();
					}
				}
			}
		}

		/// <summary>
		/// Manages the mouse going outside of the control bounds.
		/// </summary>
		protected override void OnMouseLeave(EventArgs e)
		{
			// Tracks the mouse for the button state
			m_isDown = false;
			UnhoverLinkButton(m_linkIndexOfCurrentButton);
		}

		/// <summary>
		/// Fixes the issue of colors not painting the selected item correctly after focus is regained.
		/// </summary>
		/// <param name="e">Event data.</param>
		protected override void OnGotFocus(EventArgs e)
		{
			Refresh();
		}

		/// <summary>
		/// Manages the navigation of the list via keys.
		/// </summary>
		/// <param name="e">Event data.</param>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			timerKeyNavigation.Stop();
			timerKeyNavigation.Start();
			if (Char.IsLetterOrDigit(e.KeyChar))
			{
				m_currentNavigationText += e.KeyChar;
				if (!m_currentNavigationText.Equals(new string(e.KeyChar, m_currentNavigationText.Length)))
				{
					e.KeyChar = '\0';
					int index = FindString(m_currentNavigationText);
					if (index != -1)
						this.SelectedIndex = index;
				}
			}
		}

		protected void timerKeyNavigation_Tick(object sender, EventArgs e)
		{
			m_currentNavigationText = "";
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Initializes the control.
		/// </summary>
		public void Initialize(ToolTip toolTip)
		{
			// Enable custom drawings
			this.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
			this.ItemHeight = (int)(this.Font.Height * 4.55);
			this.SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.DoubleBuffer, true);

			// Init controls
			this.timerKeyNavigation = new Timer();
			this.timerKeyNavigation.Interval = 900;
			this.timerKeyNavigation.Tick += new EventHandler(timerKeyNavigation_Tick);
			this.m_currentNavigationText = "";

			// Get the required values
			m_titleFont = new Font(this.Font.Name, this.Font.Size + 0.5f, System.Drawing.FontStyle.Regular);
			m_regularFont = new Font(this.Font.Name, this.Font.Size, System.Drawing.FontStyle.Regular);
			m_horizontalSpace = (int)(this.Font.Height * 1.55 * 0.25);
			string thisPath = System.Reflection.Assembly.GetExecutingAssembly().Location;
			string resourcePath =
				string.Format("pack://application:,,,/{0};component/",
				System.IO.Path.GetFileNameWithoutExtension(thisPath));
			
			m_bmpLinkResolved = RevitUI.GetBitmapFromResources(
				resourcePath + Constants.LinkResolvedImage + Constants.PNGExtension);
			m_bmpLinkUnresolved = RevitUI.GetBitmapFromResources(
				resourcePath + Constants.LinkUnresolvedImage + Constants.PNGExtension);
			m_bmpLinkProposed = RevitUI.GetBitmapFromResources(
				resourcePath + Constants.LinkResolvedImage + Constants.PNGExtension);

			// Get the strings
			m_linkResolvedText = DS.LocalizedStrings.LinkResolved;
			m_linkUnresolvedText = DS.LocalizedStrings.LinkUnresolved;
			m_linkProposedText = DS.LocalizedStrings.LinkProposed;
			m_doubleClickToSelectText = DS.LocalizedStrings.DoubleClickToSelectLink;

			// Init the state of the control
			m_linkIndexOfCurrentButton = -1;
			m_linkToInvalidate = -1;
			m_isDown = false;
			m_currentHoveredLinkIndex = -1;
			m_currentHoveredLinkPartIndex = -1;

			// Store the tooltip
			m_toolTip = toolTip;
		}

		/// <summary>
		/// Creates a new instance of the control.
		/// </summary>
		public LinksListBox()
		{
		}

		/// <summary>
		/// Replaces the listbox's internal list with a collection of links.
		/// </summary>
		/// <param name="links">the collection of links.</param>
		public void AddLinks(List<Link> links)
		{
			this.Items.Clear();
			foreach (Link link in links)
			{
				this.Items.Add(link);
			}
		}

		#endregion

		#region Delegate Wiring

		public event LinkButtonEventHandler OnLinkButtonClick;
		protected void raise_OnLinkButtonClick()
		{
			LinkButtonEventHandler handler = OnLinkButtonClick; // Thread-safe.
			if (handler != null)
				handler();
		}

		#endregion
	}
}
