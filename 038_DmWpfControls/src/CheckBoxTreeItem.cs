/*
 * A WPF tree view item whose header is a horizontal row of an optional 18×18 icon, a check box and
 * a text label. Checking or unchecking the box raises a bubbling Check or UnCheck routed event
 * from the item. It then pushes the same state down through Items to every descendant item.
 * Setting m_isChecked from code cascades to the descendants in the same way. ChangeColor restyles
 * the label and the item background from a colour set.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Drawing.Imaging;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System;
using System.IO;

namespace DmWpfControls
{
    public class CheckBoxTreeItem : TreeViewItem
    {
        /// <summary>
        /// Both events bubble, so a handler on a parent item or the containing tree receives them
        /// from any nested item, with this item as the source.
        /// </summary>
        public static readonly RoutedEvent CheckEvent = EventManager.RegisterRoutedEvent("Check", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CheckBoxTreeItem));
        public static readonly RoutedEvent UnCheckEvent = EventManager.RegisterRoutedEvent("UnCheck", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CheckBoxTreeItem));

#region publicProps
        public List<CheckBoxTreeItem> Children = new List<CheckBoxTreeItem>();

        public string m_publicName;
        public string m_nodeID;

        private CheckBox m_checkBox;
        private Image m_image;
        private TextBlock m_textBlock;
        private StackPanel m_stackpanel;

        public bool m_isChecked
        {
            // An indeterminate (null) check box state reads as false.
            get => m_checkBox.IsChecked ?? false;
            set
            {
                m_checkBox.IsChecked = value;
                // Setting a child's box also fires that child's own Checked or Unchecked handler
                // when its value changes, so each changed descendant raises its own event too.
                RecursiveCheck(this.Items, value);
            }
        }
        public string text
        {
            get => m_textBlock.Text;
            set
            {
                // A null value is stored as an empty string, so the getter never returns null.
                if (value == null) m_textBlock.Text = string.Empty;
                else m_textBlock.Text = value;
            }
        }
        #endregion

        public CheckBoxTreeItem(string itemText, System.Drawing.Image Image, string Name, string NodeID = "") : base()
        {
            m_stackpanel = new StackPanel();
            // With no image the header holds only the check box and the text.
            if (Image != null)
            {
                m_image = new Image();
                m_image.Source = ConvertImage(Image);
                m_image.Width = 18; m_image.Height = 18;
                m_stackpanel.Children.Add(m_image);
            }

            m_checkBox = new CheckBox();
            m_nodeID = NodeID;
            m_textBlock = new TextBlock();
            m_publicName = Name;
            m_textBlock.Text = itemText;
            m_stackpanel.Orientation = Orientation.Horizontal;
            // Checked and Unchecked fire only when IsChecked actually changes, so setting the
            // current value again raises nothing.
            m_checkBox.Checked += Checked;
            m_checkBox.Unchecked += Unchecked;
            m_stackpanel.Children.Add(m_checkBox);
            m_stackpanel.Children.Add(m_textBlock);
            this.Header = m_stackpanel;
        }

        public event RoutedEventHandler Check
        {
            add
            {
                this.AddHandler(CheckEvent, value);
            }
            remove
            {
                this.RemoveHandler(CheckEvent, value);
            }
        }
        public event RoutedEventHandler UnCheck
        {
            add
            {
                this.AddHandler(UnCheckEvent, value);
            }
            remove
            {
                this.RemoveHandler(UnCheckEvent, value);
            }
        }

        // CheckBox Methods
        private void Checked(object sender, RoutedEventArgs e)
        {
            // Handlers of Check run before the descendants are updated, so during the event the
            // children still show their old state.
            this.RaiseEvent(new RoutedEventArgs(CheckEvent, this));
            RecursiveCheck(this.Items, m_isChecked);
        }
        private void Unchecked(object sender, RoutedEventArgs e)
        {
            this.RaiseEvent(new RoutedEventArgs(UnCheckEvent, this));
            RecursiveCheck(this.Items, m_isChecked);
        }

        private static ImageSource ConvertImage(System.Drawing.Image image)
        {
            try
            {
                var bitmapImage = new BitmapImage();
                bitmapImage.BeginInit();

                var memStream = new MemoryStream();
                image.Save(memStream, ImageFormat.Png);

                // The stream must be rewound after Save so the decoder reads the PNG from its
                // start.
                memStream.Seek(0, SeekOrigin.Begin);
                bitmapImage.StreamSource = memStream;

                bitmapImage.EndInit();
                return bitmapImage;
            }
            catch (Exception)
            {
                // Any failure while saving or decoding yields null, which leaves the icon with no
                // source instead of throwing from the constructor.
                return null;
            }
        }
        private void RecursiveCheck(ItemCollection trvItems, bool isChecked)
        {
            // Each entry of Items is cast to CheckBoxTreeItem, so an item of any other type makes
            // this loop throw.
            foreach (CheckBoxTreeItem item in trvItems)
            {
                item.m_isChecked = isChecked;
                RecursiveCheck(item.Items, isChecked);
            }
        }

        public void ChangeColor(CheckBoxTreeViewItemColor colors)
        {
            m_textBlock.Foreground = colors.m_textBrush;
            m_textBlock.Background = colors.m_backGroundBrush;
            // The same background brush goes on the label and on the whole item, so the label
            // blends into the row.
            this.Background = colors.m_backGroundBrush;
        }
    }
}
