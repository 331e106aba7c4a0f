/*
 * Adjusts the drawing-compare information window when it opens. The two path labels are shown as
 * visual directory paths, and the two file-name text blocks get version suffixes from
 * CompareInfoHolder. The Copy button's command is wrapped in CopyCommandFilter, which rewrites the
 * copied clipboard text the same way. Afterwards the window hook is removed.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class InformationHook : WpfHookBase
    {
        public override void ProcessWfpWindow(Window window)
        {
            // Labels are changed only when found and holding string content.
            var label1 = VisualTreeUtils.GetControlChild<Label>(window, "Label_4");
            var label2 = VisualTreeUtils.GetControlChild<Label>(window, "Label_12");

            if (label1 != null && label1.Content is string)
            {
                label1.Content = PwPathUtils.GetVisualDirPath((string)label1.Content);
            }
            if (label2 != null && label2.Content is string)
            {
                label2.Content = PwPathUtils.GetVisualDirPath((string)label2.Content);
            }

            // Versions come from the compare system variables read now; an empty version leaves
            // the name untouched.
            var compareInfo = new CompareInfoHolder();
            if (!string.IsNullOrEmpty(compareInfo.Version1))
            {
                var label1FileName = VisualTreeUtils.GetControlChild<TextBlock>(window, "Label_2");
                if (label1FileName != null)
                {
                    label1FileName.Text += string.Format(" ({0})", compareInfo.Version1);
                }
            }
            if (!string.IsNullOrEmpty(compareInfo.Version2))
            {
                var label2FileName = VisualTreeUtils.GetControlChild<TextBlock>(window, "Label_10");
                if (label2FileName != null)
                {
                    label2FileName.Text += string.Format(" ({0})", compareInfo.Version2);
                }
            }

            var copyButton = VisualTreeUtils.GetControlChild<Button>(window, "Button_Copy");
            // The original command is handed to the filter, which edits the clipboard in Ended.
            if (copyButton != null)
                copyButton.Command = new CopyCommandFilter(copyButton.Command);

            WinHook.UnHook();
        }
        /// <summary>
        /// Same lookup as CompareInfoHolder.GetVersionFromPathVar without the moniker output; it
        /// returns "" when the path has no moniker.
        /// </summary>
        internal static string GetVersionFromPathVar(string pathVariable, out string fileName)
        {
            var path = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable(pathVariable).ToString();
            fileName = System.IO.Path.GetFileName(path);

            var moniker = PwPathUtils.GetMoniker(path);
            if (string.IsNullOrEmpty(moniker))
                return "";
            return PwPathUtils.VersionFromMoniker(moniker);
        }
        public class CopyCommandFilter : CommandFilter
        {
            public CopyCommandFilter(ICommand cmd)
            : base(cmd)
            {
            }

            protected override bool WillStart(object parameter)
            {
                return true;
            }

            private string AddNewLine(string str, string name, string value)
            {
                str += name;
                str += ":";
                str += value;
                str += "\r\n";
                return str;
            }
            /// <summary>
            /// Post-processes the clipboard after the copy. Each CRLF-separated line is split at
            /// its first colon, e.g. "File:a.dwg" gives name "File" and value "a.dwg". The first
            /// FileName1 value gets Version1, later FileName2 values get Version2, and other values
            /// are replaced by their visual directory path. Every piece, including the empty piece
            /// after a trailing CRLF, is written back with CRLF, so "x\r\n" becomes "x\r\n\r\n".
            /// </summary>
            protected override void Ended(object parameter)
            {
                string clipboardText = Clipboard.GetText();
                if (string.IsNullOrEmpty(clipboardText))
                    return;

                var compareInfo = new CompareInfoHolder();
                var firstFileUpdated = false;
                var changedStr = "";

                var splittedByNewLine = clipboardText.Split(new string[] { "\r\n" }, StringSplitOptions.None);
                foreach (var line in splittedByNewLine)
                {
                    int colon = line.IndexOf(':');
                    if (colon == -1)
                    {
                        changedStr += line;
                        changedStr += "\r\n";
                        continue;
                    }
                    var name = line.Substring(0, colon).TrimEnd(':');
                    // TrimStart removes the separator and any further leading colons, so "a::b"
                    // yields value "b" and is rebuilt as "a:b".
                    var value = line.Substring(colon).TrimStart(':');
                    // Same first-then-second rule as the table update; a FileName1 line without a
                    // version is copied unchanged.
                    if (value.Equals(compareInfo.FileName1, StringComparison.OrdinalIgnoreCase) && !firstFileUpdated)
                    {
                        firstFileUpdated = true;
                        if (!string.IsNullOrEmpty(compareInfo.Version1))
                            changedStr = AddNewLine(changedStr, name, value + string.Format(" ({0})", compareInfo.Version1));
                        else
                        {
                            changedStr += line;
                            changedStr += "\r\n";
                        }
                        continue;
                    }
                    if (firstFileUpdated && value.Equals(compareInfo.FileName2, StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(compareInfo.Version2))
                    {
                        changedStr = AddNewLine(changedStr, name, value + string.Format(" ({0})", compareInfo.Version2));
                        continue;
                    }
                    var visual = PwPathUtils.GetVisualDirPath(value);
                    if (!value.Equals(visual))
                        changedStr = AddNewLine(changedStr, name, visual);
                    else
                    {
                        changedStr += line;
                        changedStr += "\r\n";
                    }

                }
                // The clipboard is written only when the rebuilt text differs.
                if (!changedStr.Equals(clipboardText))
                    Clipboard.SetText(changedStr);
            }
        }
    }
}
