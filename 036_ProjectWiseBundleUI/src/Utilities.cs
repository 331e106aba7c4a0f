/*
 * Static helpers shared by the bundle's pages: a credential check through NativeMethods.LogonUser,
 * a jump to the summary page, yes/no parsing, path validation with user messages, text trimming,
 * and reading a package's comma-separated AddLocal list. The path helpers build on each other.
 * ValidatePath splits the path with SplitPath, checks the drive, the characters and any extra
 * colons, and finally requires TryGetFullPath to return the path unchanged. IsUNCPath decides when
 * GetFullPath is skipped, and GetPathValidationMessage turns each failing result into a resource
 * text.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Windows.Controls;
using System.Windows.Markup;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using WixInstallBA;
using System.Security;
using System.Runtime.InteropServices;
using System.DirectoryServices.AccountManagement;
using System.Windows;
using System.Security.Cryptography.X509Certificates;

namespace ProjectWiseBundleUI
{
    static class Utilities
    {
        public static bool ValidateUserCredentials(string domain, string username, SecureString passwordString)
        {
            IntPtr token = IntPtr.Zero;
            // The SecureString is copied into unmanaged memory only for this call; the finally
            // block zeroes and frees it whether the logon succeeds, fails or throws.
            IntPtr passwordPtr = Marshal.SecureStringToGlobalAllocUnicode(passwordString);

            try
            {
                // The logon result is the answer. Any token it opens only serves to prove the
                // credentials and is closed in finally.
                return NativeMethods.LogonUser(
                    username,
                    domain,
                    passwordPtr,
                    2,
                    0, // LOGON32_PROVIDER_DEFAULT
                    ref token
                );
            }
            catch (Exception ex)
            {
                // Exceptions are logged with the user and domain, but not the password, and are
                // treated as invalid credentials.
                WixInstallBA.WixInstallBA.SetupModel.Engine.Log(LogLevel.Error, string.Format("Failed to validate user {0} against domain {1} with exception: {2}", username, domain, ex.Message));
                return false;
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(passwordPtr);
                if (token != IntPtr.Zero)
                    NativeMethods.CloseHandle(token);
            }
        }

        public static void ButtonClick_PageChange_SummaryModal(object sender, System.Windows.RoutedEventArgs e)
        {
            Grid summaryPage = WixInstallBA.WixInstallBA.SetupView.GetPageByName("SummaryPage");
            // Finds the page registered as SummaryPage and switches to it through the setup view's
            // modal page change, passing on the click's sender and arguments.
            WixInstallBA.WixInstallBA.SetupView.ButtonClick_PageChange_Modal(sender, e, summaryPage, true);
        }

        public static bool YesNoToBool(string text, bool defaultValue = true)
        {
            // Null or empty text returns the default, which is true unless given; any other text
            // is interpreted by the shared StrValueInterpreter.
            if (string.IsNullOrEmpty(text))
                return defaultValue;
            return WixInstallBA.LayoutUtil.StrValueInterpreter.YesNoToBool(text);
        }

        /// <summary>
        /// Gets the full path, and takes care of # and & in the <paramref name="path"/>
        /// </summary>
        /// <param name="path">The input file name</param>
        /// <param name="fullPath">The output <see cref="System.IO.Path.GetFullPath(string)"/></param>
        /// <returns>Returns false, if <see cref="System.IO.Path.GetFullPath(string)"/> throws</returns>
        public static bool TryGetFullPath(string path, out string fullPath)
        {
            fullPath = string.Empty;
            try
            {
                // UNC paths are returned as they are, without calling GetFullPath; fullPath stays
                // empty when the call throws.
                fullPath = IsUNCPath(path) ? path : System.IO.Path.GetFullPath(path);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Validates a path. It checks the validity of characters and roots of the specified path
        /// </summary>
        /// <param name="path">The input path</param>
        /// <returns><see cref="PathValidation"/></returns>
        public static PathValidation ValidatePath(string path)
        {
            // Empty is invalid
            if (string.IsNullOrWhiteSpace(path))
            {
                return PathValidation.Empty;
            }

            try
            {
                // Trim
                path = path.Trim();

                // Unify the directory separator
                path = path.Replace(System.IO.Path.AltDirectorySeparatorChar, System.IO.Path.DirectorySeparatorChar);

                // <root>\<pathWithoutRoot>
                string root, pathWithoutRoot;
                // For "C:\Data\App" the root is "C:\" and the rest is "Data\App"; a UNC path has
                // no root and is checked whole.
                SplitPath(path, out root, out pathWithoutRoot);

                // If path drive is invalid
                if (!string.IsNullOrEmpty(root) && !Directory.Exists(root))
                {
                    // A drive that doesn't exist, such as "Q:\" on a machine without Q, gives
                    // InvalidDrive before any characters are examined.
                    return PathValidation.InvalidDrive;
                }

                // On even though if the root is valid, the pathWithoutRoot may contain invalid characters
                bool pathContainsInvalidChars = PathContainsInvalidChar(pathWithoutRoot);
                // A colon is allowed only in the root, so "C:\a:b" is rejected here.
                bool pathContainsExtraVolSeparator = !string.IsNullOrEmpty(pathWithoutRoot) && (pathWithoutRoot.IndexOf(System.IO.Path.VolumeSeparatorChar) >= 0);

                if (pathContainsInvalidChars || pathContainsExtraVolSeparator)
                    return PathValidation.InvalidCharacters;

                // Now we have a valid relative path, and special characters like # and % are handled in GetFullPath call
                string fullPath;
                if (TryGetFullPath(path, out fullPath))
                {
                    // Only a path that GetFullPath leaves unchanged is valid. A relative path like
                    // "Data\App" expands against the current directory, no longer matches, and
                    // ends as InvalidPath. The comparison uses the trimmed, separator-unified
                    // text, so "C:/Data" passes.
                    if (string.Equals(path, fullPath, StringComparison.OrdinalIgnoreCase))
                    {
                        return PathValidation.Valid;
                    }
                }
            }
            catch
            {
            }

            return PathValidation.InvalidPath;
        }

        /// <summary>
        /// Verifies if the path is a full UNC path
        /// </summary>
        /// <param name="path">The path to be verified</param>
        /// <returns>True if the path is a full UNC path</returns>
        public static bool IsUNCPath(string path)
        {
            bool isUncPath = false;
            try
            {
                // Relative paths make the Uri constructor throw, which is reported as not UNC;
                // "\\server\share" gives true and "C:\Data" gives false.
                Uri uri = new Uri(path);
                isUncPath = uri.IsUnc;
            }
            catch
            {
            }

            return isUncPath;
        }

        public static bool ArePathsIdentical(string path1, string path2)
        {
            // Exact case-insensitive matches return early. Otherwise both paths are expanded and
            // trailing separators removed, so "C:\Data\" and "C:\Data" count as identical. If
            // either expansion throws, the paths count as different.
            if (string.Equals(path1, path2, StringComparison.InvariantCultureIgnoreCase))
                return true;

            // Trim the trailing directory separator '\'
            bool identical = false;
            try
            {
                path1 = System.IO.Path.GetFullPath(path1).TrimEnd(System.IO.Path.DirectorySeparatorChar);
                path2 = System.IO.Path.GetFullPath(path2).TrimEnd(System.IO.Path.DirectorySeparatorChar);

                identical = string.Equals(path1, path2, StringComparison.InvariantCultureIgnoreCase);
            }
            catch
            {
            }

            return identical;
        }

        /// <summary>
        /// Gets the error message based on the path validation result
        /// </summary>
        /// <param name="pathValidation">PathValidation result</param>
        /// <returns>Error message</returns>
        public static string GetPathValidationMessage(PathValidation pathValidation)
        {
            string userMessage = string.Empty;
            // Valid, or any other unlisted value, leaves the message empty.
            switch (pathValidation)
            {
                case PathValidation.Empty:
                    userMessage = Properties.Resources.ErrorText_EmptyPath;
                    break;

                case PathValidation.InvalidPath:
                    userMessage = Properties.Resources.ErrorText_InvalidPath;
                    break;

                case PathValidation.InvalidDrive:
                    userMessage = Properties.Resources.ErrorText_InvalidDrive;
                    break;

                case PathValidation.InvalidCharacters:
                    userMessage = Properties.Resources.ErrorText_ContainInvalidChar;
                    break;
            }

            return userMessage;
        }

        private static bool PathContainsInvalidChar(string path)
        {
            // Only the part after the root is checked here; a null or empty remainder counts as
            // having no invalid characters.
            return !string.IsNullOrEmpty(path) && path.IndexOfAny(System.IO.Path.GetInvalidPathChars()) >= 0;
        }

        /// <summary>
        /// Splits a path into root and the rest of the path
        /// </summary>
        private static void SplitPath(string path, out string root, out string pathWithoutRoot)
        {
            root = string.Empty;
            pathWithoutRoot = string.Empty;

            if (string.IsNullOrWhiteSpace(path))
                return;

            // Trim
            path = path.Trim();

            // Check for UNC path
            if (IsUNCPath(path))
            {
                // UNC paths are not split; the root stays empty, so ValidatePath skips the drive
                // check for them.
                pathWithoutRoot = path;
            }
            else
            {
                // Get the root
                try
                {
                    // If GetPathRoot throws, both outputs stay empty.
                    root = System.IO.Path.GetPathRoot(path);
                    pathWithoutRoot = string.IsNullOrEmpty(root) ? path : path.Substring(root.Length);
                }
                catch
                {
                }
            }
        }

        public static void TrimText(TextBox textBox)
        {
            // Null boxes and empty text are left alone; a box holding only spaces becomes empty.
            if (textBox != null && !string.IsNullOrEmpty(textBox.Text))
            {
                textBox.Text = textBox.Text.Trim();
            }
        }

        public static List<string> GetAddLocalListForPackage(string packageName)
        {
            // For package "Core" the variable read is "Core.AddLocal". A value of "A, B,,C "
            // yields A, B and C, with blank entries dropped and each name trimmed.
            string propertyName = string.Format("{0}.AddLocal", packageName);
            string addLocalList = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(propertyName);
            string[] compsInAddLocal = addLocalList.Split(',');
            List<string> componentsInAddLocal = new List<string>();
            foreach (string addLocalComp in compsInAddLocal)
            {
                if (!string.IsNullOrWhiteSpace(addLocalComp))
                {
                    componentsInAddLocal.Add(addLocalComp.Trim());
                }
            }
            return componentsInAddLocal;
        }
    }
}
