// Stand-in for the maker's bootstrapper application (WixInstallBA): its window's page navigation, and the base class
// of the installer pages. Pages are the named Grids of the page controls; the sequence of the planned action's
// UISequence (in the layout) orders them, and a page whose variable "<page>_SHOW" is "no" is skipped.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using WixInstallBA.LayoutUtil;

namespace WixInstallBA
{
    public class SetupView
    {
        // The page Grids, kept as objects: this class is loaded where WPF is absent too (the extensions run without UI).
        readonly Dictionary<string, object> m_pages = new Dictionary<string, object>();
        readonly Stack<string> m_modalReturns = new Stack<string>();

        public string CurrentPage { get; private set; }

        string[] Sequence
        {
            get
            {
                var action = WixInstallBA.SetupModel.PlannedAction.ToString();
                var sequence = WixInstallBA.SetupModel.LayoutSettings.UISequences.FirstOrDefault(s => s.Action == action);
                return sequence?.Sequence.Split(',') ?? new string[0];
            }
        }

        public bool IsUISequenceContainsBackPage => Array.IndexOf(ActivePages, CurrentPage) > 0;

        string[] ActivePages => Sequence.Where(page => page == CurrentPage
            || !string.Equals(WixInstallBA.SetupModel.SafeStringVariable(page + "_SHOW"), "no", StringComparison.OrdinalIgnoreCase)).ToArray();

        public void AddPage(Grid page)
        {
            m_pages[page.Name] = page;
            if (CurrentPage == null) ShowPage(Sequence.FirstOrDefault() ?? page.Name);
            else page.Visibility = page.Name == CurrentPage ? Visibility.Visible : Visibility.Collapsed;
        }

        public Grid GetPageByName(string name) => m_pages.TryGetValue(name, out var page) ? (Grid)page : null;

        public void ShowPage(string name)
        {
            CurrentPage = name;
            foreach (Grid page in m_pages.Values)
                page.Visibility = page.Name == name ? Visibility.Visible : Visibility.Collapsed;
        }

        public void ButtonClick_PageChangeNext(object sender, RoutedEventArgs e)
        {
            var pages = ActivePages;
            int index = Array.IndexOf(pages, CurrentPage);
            if (index + 1 < pages.Length) ShowPage(pages[index + 1]);
        }

        public void ButtonClick_PageChangeBack(object sender, RoutedEventArgs e)
        {
            var pages = ActivePages;
            int index = Array.IndexOf(pages, CurrentPage);
            if (index > 0) ShowPage(pages[index - 1]);
        }

        public void ButtonClick_PageChange_Modal(object sender, RoutedEventArgs e, Grid page, bool replaceReturn = false)
        {
            if (replaceReturn) m_modalReturns.Clear();
            else m_modalReturns.Push(CurrentPage);
            ShowPage(page.Name);
        }

        public void ButtonClick_PageChange_ModalBack(object sender, RoutedEventArgs e, Grid page)
        {
            ShowPage(m_modalReturns.Count > 0 ? m_modalReturns.Pop() : Sequence.FirstOrDefault());
        }

        public void ButtonClick_PageChange_ProgressPage(object sender, RoutedEventArgs e)
        {
            ShowPage("ProgressPage");
            WixInstallBA.SetupViewModel.ApplyCommand.Execute(null);
        }

        public void ButtonClick_PageChange_Cancel(object sender, RoutedEventArgs e)
        {
            WixInstallBA.SetupModel.Engine.Quit(1602); // ERROR_INSTALL_USEREXIT
        }
    }

    /// <summary>Base of an installer page: a user control whose named Grid is the page.</summary>
    public class UserControlBase : UserControl
    {
        protected override void OnContentChanged(object oldContent, object newContent)
        {
            base.OnContentChanged(oldContent, newContent);
            if (newContent is Grid page && !string.IsNullOrEmpty(page.Name))
                WixInstallBA.SetupView.AddPage(page);
        }

        protected void ButtonClick_PageChangeNext(object sender, RoutedEventArgs e) => WixInstallBA.SetupView.ButtonClick_PageChangeNext(sender, e);

        protected void ButtonClick_PageChangeBack(object sender, RoutedEventArgs e) => WixInstallBA.SetupView.ButtonClick_PageChangeBack(sender, e);

        protected void ButtonClick_PageChange_Modal(object sender, RoutedEventArgs e, Grid page) => WixInstallBA.SetupView.ButtonClick_PageChange_Modal(sender, e, page);

        protected void ButtonClick_PageChange_ModalBack(object sender, RoutedEventArgs e, Grid page) => WixInstallBA.SetupView.ButtonClick_PageChange_ModalBack(sender, e, page);

        protected void ButtonClick_PageChange_ProgressPage(object sender, RoutedEventArgs e) => WixInstallBA.SetupView.ButtonClick_PageChange_ProgressPage(sender, e);

        protected void ButtonClick_PageChange_Cancel(object sender, RoutedEventArgs e) => WixInstallBA.SetupView.ButtonClick_PageChange_Cancel(sender, e);

        /// <summary>Lets the user pick a folder for the text box beside the Browse button.</summary>
        protected void ButtonClick_BrowseFolder(object sender, RoutedEventArgs e)
        {
            var textBox = ((sender as FrameworkElement)?.Parent as Panel)?.Children.OfType<TextBox>().FirstOrDefault();
            if (textBox == null) return;
            using (var dialog = new System.Windows.Forms.FolderBrowserDialog { SelectedPath = textBox.Text })
            {
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    textBox.Text = dialog.SelectedPath;
            }
        }
    }

    public static class Util
    {
        /// <summary>The icon as a WPF image, or null where it cannot be converted.</summary>
        public static BitmapImage GetSystemImage(Icon icon)
        {
            try
            {
                var stream = new System.IO.MemoryStream();
                icon.ToBitmap().Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                stream.Position = 0;
                var image = new BitmapImage();
                image.BeginInit();
                image.StreamSource = stream;
                image.EndInit();
                return image;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
