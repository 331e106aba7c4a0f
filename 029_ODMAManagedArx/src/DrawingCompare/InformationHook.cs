/*
 * Adjusts the compare information dialog when it opens. The two directory labels are converted
 * with GetVisualDirPath, and the two file name text blocks gain a version suffix from a fresh
 * CompareInfoHolder when a version exists. The copy button's command is wrapped in
 * CopyCommandFilter, then WinHook.UnHook is called. The filter lets the original copy run, then
 * rewrites the clipboard text line by line with the same file name and path rules that
 * CompareInsertInfoHandler applies to drawing tables.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.AutoCAD.ApplicationServices.Core;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class InformationHook : WpfHookBase
    {
        public override void ProcessWfpWindow(Window window)
        {
            var dir1Label = VisualTreeUtils.GetControlChild<Label>(window, "Label_4");
            var dir2Label = VisualTreeUtils.GetControlChild<Label>(window, "Label_12");
            if (dir1Label != null && dir1Label.Content is string)
            {
                dir1Label.Content = PwPathUtils.GetVisualDirPath((string) dir1Label.Content);
            }
            if (dir2Label != null && dir2Label.Content is string)
            {
                dir2Label.Content = PwPathUtils.GetVisualDirPath((string) dir2Label.Content);
            }

            var info = new CompareInfoHolder();
            // An empty version leaves the text block unchanged; e.g. text a.dwg with Version1 v
            // becomes a.dwg (v).
            if (!String.IsNullOrEmpty(info.Version1))
            {
                var fname1Label = VisualTreeUtils.GetControlChild<TextBlock>(window, "Label_2");
                if (fname1Label != null)
                {
                    fname1Label.Text += String.Format(" ({0})", info.Version1);
                }
            }
            if (!String.IsNullOrEmpty(info.Version2))
            {
                var fname2Label = VisualTreeUtils.GetControlChild<TextBlock>(window, "Label_10");
                if (fname2Label != null)
                {
                    fname2Label.Text += String.Format(" ({0})", info.Version2);
                }
            }
            var copyButton = VisualTreeUtils.GetControlChild<Button>(window, "Button_Copy");
            if (copyButton != null)
            {
                // The original command is kept inside the filter, which forwards CanExecute to it.
                copyButton.Command = new CopyCommandFilter(copyButton.Command);
            }
            WinHook.UnHook();
        }

        /// <summary>
        /// Same lookup as CompareInfoHolder.GetVersionFromPathVar, but without returning the
        /// moniker.
        /// </summary>
        internal static String GetVersionFromPathVar(string pathVariable, out String fileName)
        {
            var path = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable(pathVariable).ToString();
            fileName = System.IO.Path.GetFileName(path);
            String moniker = PwPathUtils.GetMoniker(path);
            if (String.IsNullOrEmpty(moniker))
                return "";
            return PwPathUtils.VersionFromMoniker(moniker);
        }

        public class CopyCommandFilter : CommandFilter
        {
            public CopyCommandFilter(ICommand cmd) : base(cmd)
            {
            }

            /// <summary>
            /// Always lets the wrapped copy command run, so Ended sees its clipboard output.
            /// </summary>
            protected override bool WillStart(object parameter)
            {
                return true;
            }

            /// <summary>
            /// Appends one name:value line ending in CRLF and returns the longer string.
            /// </summary>
            private String AddNewLine(String str, String name, String value)
            {
                str += name;
                str += ":";
                str += value;
                str += "\r\n";
                return str;
            }

            protected override void Ended(object parameter)
            {
                var txt = Clipboard.GetText();
                if (String.IsNullOrEmpty(txt))
                    return;
                var info = new CompareInfoHolder();
                var isLine1 = false;
                var newStr = "";
                foreach (var line in txt.Split(new[] {"\r\n"}, StringSplitOptions.None))
                {
                    // Lines without a colon are copied as they are. For other lines the name is
                    // the text before the first colon and the value is everything after it, with
                    // leading colons stripped and spaces kept, so a:b:c gives name a and value
                    // b:c.
                    var ind = line.IndexOf(':');
                    if (ind == -1)
                    {
                        newStr += line;
                        newStr += "\r\n";
                        continue;
                    }
                    var name = line.Substring(0, ind).TrimEnd(new []{':'});
                    var value = line.Substring(ind).TrimStart(new[] {':'});
                    // The first line whose value equals FileName1 marks the first file, whether or
                    // not a version is appended; e.g. File:a.dwg with Version1 v becomes
                    // File:a.dwg (v).
                    if (value.Equals(info.FileName1, StringComparison.OrdinalIgnoreCase) && !isLine1)
                    {
                        isLine1 = true;

                        if (!String.IsNullOrEmpty(info.Version1))
                        {
                            newStr = AddNewLine(newStr, name, value + String.Format(" ({0})", info.Version1));
                        }
                        else
                        {
                            newStr += line;
                            newStr += "\r\n";
                        }
                    }
                    else if (isLine1 && value.Equals(info.FileName2, StringComparison.OrdinalIgnoreCase) && !String.IsNullOrEmpty(info.Version2))
                    {
                        newStr = AddNewLine(newStr, name, value + String.Format(" ({0})", info.Version2));
                    }
                    else
                    {
                        // Any other value is tried as a path, and the line is rewritten only when
                        // GetVisualDirPath changes it.
                        var vPath = PwPathUtils.GetVisualDirPath(value);
                        if (!value.Equals(vPath))
                        {
                            newStr = AddNewLine(newStr, name, vPath);
                        }
                        else
                        {
                            newStr += line;
                            newStr += "\r\n";
                        }
                    }
                }
                // The clipboard is written only when the rebuilt text differs from what the copy
                // produced.
                if (!newStr.Equals(txt))
                {
                    Clipboard.SetText(newStr);
                }
            }
        }
    }
}
