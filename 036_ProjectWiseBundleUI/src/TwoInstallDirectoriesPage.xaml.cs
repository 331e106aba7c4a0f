/*
 * Builds the install-directories page around an InstallDirectorySettings data context. The
 * constructor fills a licence sentence, including an inline link, from a resource string. Clicking
 * that link, or pressing Space or Enter on it, opens the licence document; the implementation
 * guide link works the same way. Both documents are named by bundle variables and looked up in the
 * folder held by WixExtractedTempFolder. The guide text is hidden when no guide document is named.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using WixInstallBA;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using System.Diagnostics.CodeAnalysis;
using System.Security.AccessControl;
using System.Diagnostics;
using SetupPagesLib;
using SetupPagesLib.Properties;
using System.Xml;

namespace ProjectWiseBundleUI
{
    /// <summary>
    /// Interaction logic for TwoInstallDirectoriesPage.xaml
    /// </summary>
    public partial class TwoInstallDirectoriesPage : UserControlBase
    {
        public TwoInstallDirectoriesPage()
            : base()
        {
            // Initialize our datacontext to our custom bindings
            this.InitializeComponent();
            this.DataContext = new InstallDirectorySettings();

            var hyperLinkData = SetupPagesLib.Properties.Resources.AcceptCheckBoxCompanionApp_Title;
            if (!string.IsNullOrEmpty(hyperLinkData))
            {
                var txtSplits = hyperLinkData.Split('{', '}');

                if (txtSplits.Length > 0)
                    LicensingAgreement_Text1.Text = txtSplits[0];

                if (txtSplits.Length > 1)
                {
                    // If the middle part isn't well-formed XML, the exception is ignored and the
                    // link keeps its current text.
                    try
                    {
                        var xmlDoc = new XmlDocument();
                        // With no resolver, the fragment loads without fetching external
                        // resources. Only the Name attribute of its root element is used as the
                        // link text.
                        xmlDoc.XmlResolver = null;
                        xmlDoc.LoadXml(txtSplits[1]);

                        if (xmlDoc.DocumentElement != null)
                        {
                            LicensingAgreement_HyperLink.Text = xmlDoc.DocumentElement.GetAttribute("Name");
                        }
                    }
                    catch
                    {
                    }
                }

                if (txtSplits.Length > 2)
                {
                    LicensingAgreement_Text2.Text = txtSplits[2];
                }
            }

            // Hidden rather than Collapsed, so the text keeps its layout space when no guide
            // document is set.
            ImplementationGuide_Text.Visibility = string.IsNullOrEmpty(ImplementationGuideDocument) ? Visibility.Hidden : Visibility.Visible;
        }

        private void LicensingAgreement_HyperLink_MouseDown(object sender, MouseButtonEventArgs e)
        {
            LaunchLicenseAgreementDocument(sender);
        }

        private void LicensingAgreement_HyperLink_KeyDown(object sender, KeyEventArgs e)
        {
            // Space and Return let keyboard users open the link the same way as a click.
            if (e.Key == Key.Space || e.Key == Key.Return)
                LaunchLicenseAgreementDocument(sender);
        }

        private void ImplementationGuideDoc_HyperLink_MouseDown(object sender, MouseButtonEventArgs e)
        {
            LaunchImplementationGuideDocument(sender);
        }

        private void ImplementationGuideDoc_HyperLink_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space || e.Key == Key.Return)
                LaunchImplementationGuideDocument(sender);
        }

        private void LaunchImplementationGuideDocument(object sender)
        {
            // If no document is named, the combined path is the temp folder itself, which
            // File.Exists reports as absent, so nothing is started.
            var localDocumentFilePath = System.IO.Path.Combine(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("WixExtractedTempFolder"), ImplementationGuideDocument);
            if (!File.Exists(localDocumentFilePath))
                return;

            try
            {
                // The path names a document, so it opens in the application associated with its
                // file type; any failure to start it is ignored.
                Process.Start(localDocumentFilePath);
            }
            catch
            {
            }
        }

        private void LaunchLicenseAgreementDocument(object sender)
        {
            // Same lookup and launch as the implementation guide, using the licence document
            // variable instead.
            var localDocumentFilePath = System.IO.Path.Combine(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("WixExtractedTempFolder"), LicenseAgreementDocument);
            if (!File.Exists(localDocumentFilePath))
                return;

            try
            {
                Process.Start(localDocumentFilePath);
            }
            catch
            {
            }
        }

        public string LicenseAgreementDocument
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("BundleLicenseAgreementDoc");
            }
        }

        public string ImplementationGuideDocument
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("BundleImplementationGuideDoc");
            }
        }
    }
}
