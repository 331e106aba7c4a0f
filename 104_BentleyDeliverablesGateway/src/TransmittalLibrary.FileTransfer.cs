#region using Statements

using Bentley.ConnectCoreLibs.Providers.Abstractions;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.RefHealing;
using Bentley.Deliverables.Login;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using static BTSTypes.Operations;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Extensions.Logging;
using ProjectWise;
using SupplyChain.Authentication;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
#endregion

namespace Bentley.Deliverables.Gateway
{
  public partial class TransmittalLibrary : ITransmittalLibrary
  {
    /// <summary>Uploads the specified files to Blob storage in parallel, maximizing the speed of the transfer</summary>
    /// <param name="progress"> A collection of reported progress entries related to the upload process. </param>
    public void UploadFiles(ILogContext logScope, PackageId transmittalUri, Dictionary<Guid, HashSet<Guid>> referencedBy, IFileProgress progress, CancellationToken token)
    {
      logScope.Log("Client.OutgoingPackages.GetRequest ({0})", transmittalUri);
      using var _ = m_logger.BeginScope("UploadFiles");

      var packagesInfo = m_wsgClient.OutgoingPackages.GetRequest(transmittalUri.BentleyConnectKey, transmittalUri.Id, x => new
      {
        Folders = x.Folders.Select(f => new
        {
          f.Name,
          f.Type,
          ParentFolder = new
          {
            f.ParentFolder.Name,
            f.ParentFolder.Type,
          },
          Items = f.Items.Select(i => new
          {
            i.Id,
            i.Type,
            OriginFile = new
            {
              i.OriginFile.SourceType,
              i.OriginFile.Url,
              i.OriginFile.Name,
              i.OriginFile.Revision,
            },
          })
        }),
      });
      m_wsgClient.ExecuteMultipartRequest(new[] { packagesInfo }, null);

      token.ThrowIfCancellationRequested();

      string tempDownloadFolder = null;

      try
      {
        tempDownloadFolder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString());

        System.IO.Directory.CreateDirectory(tempDownloadFolder);

        List<ProjectWiseFileExport.Result> results;

        try
        {
          results = ProjectWiseFileExport.Export(logScope.CreateScope("ProjectWiseFileExport.Export ({0})", tempDownloadFolder), GetActiveProjectWiseDatasource(), tempDownloadFolder, packagesInfo.GetResponseAsync().Result, true);
        }
        catch (PwException ex)
        {
          this.m_logger.LogError(ex, "ProjectWise error id - {ErrorId}", ex.ErrorId);
          if (ex.ErrorId == ErrorCode.ACL_NO_ACCESS)
          {
            throw new ForDisplayException(Resources.ErrorFailedToExportFiles_NoAccess, ex.Message, ex);
          }

          throw new ForDisplayException(Resources.ErrorFailedToExportFiles, ex.Message, ex);
        }

        List<ExternalFileMapping> packageItems;
        try
        {
          packageItems = this.UploadPWDocumentsToBlobStorageInParallel(
            logScope,
            transmittalUri.BentleyConnectKey,
            results,
            progress,
            token,
            512 * 1024 * 1024,
            null,
            0).Result;
        }
        catch (AggregateException ae)
        {
          var exception = ae.InnerExceptions.FirstOrDefault(ex => ex.GetType() == typeof(ForDisplayException));
          if (exception != null)
          {
            throw exception;
          }
          throw new ForDisplayException(Resources.IssueUploadError, ae);
        }

        token.ThrowIfCancellationRequested();

        foreach (var packageItem in packageItems)
        {
          var result = results.FirstOrDefault(x => x.PackageItemId == packageItem.PackageItemId);
          if (result != null)
          {
            if (referencedBy.TryGetValue(result.PwGuid, out var pwMasters))
            {
              foreach (var pwMaster in pwMasters)
              {
                var referringResult = results.FirstOrDefault(x => x.PwGuid == pwMaster);
                if (referringResult != null)
                {
                  packageItem.AddReferenceOf(referringResult.PackageItemId);
                }
              }
            }
          }
        }

        token.ThrowIfCancellationRequested();

        if (packageItems.Count > 0)
        {
          logScope.Log("Client.Operations.ProcessExternalFiles ({0})", transmittalUri);
          m_wsgClient.Operations.ProcessExternalFiles(transmittalUri.BentleyConnectKey, transmittalUri.Id, packageItems, null);
        }
      }
      finally 
      {
        try
        {
          if (!string.IsNullOrEmpty(tempDownloadFolder))
          {
            logScope.Log("Directory.Delete ({0})", tempDownloadFolder);
            System.IO.Directory.Delete(tempDownloadFolder, true);
          }
        }
        catch (Exception ex)
        {
          logScope.Log(ex.ToString());
        }
      }
    }

    /// <summary>Cancels an issue on the transmittal uri</summary>
    public void CancelIssue(ILogContext logScope, PackageId transmittalUri)
    {
      logScope.Log("Client.Operations.CancelIssue ({0})", transmittalUri);
      m_wsgClient.Operations.CancelIssue(transmittalUri.BentleyConnectKey, transmittalUri.Id, null);
    }

    /// <summary>Downloads the specified cover letter file.</summary>
    /// <param name="transmittalUri">The transmittal.</param>
    /// <returns>A string containing the downloaded file. Empty if not found.</returns>
    public string DownloadCoverLetter(ILogContext logScope, PackageId transmittalUri)
    {
      logScope.Log("Client.OutgoingPackages.Get ({0})", transmittalUri);
      var outgoingPackageRequest = m_wsgClient.OutgoingPackages.Get(transmittalUri.BentleyConnectKey, transmittalUri.Id, x => new { x.CoverLetterFile.Url, x.CoverLetterFile.Name }, null);
      return DownloadFile(logScope, EnsureTempDirectory(), new DownloadFileUri(outgoingPackageRequest.CoverLetterFile.Url), outgoingPackageRequest.CoverLetterFile.Name, true, null, true);
    }

    private TemporaryDirectory EnsureTempDirectory()
    {
      lock (this)
      {
        return m_temporaryDirectory ?? (m_temporaryDirectory = TemporaryDirectory.Create("downloads"));
      }
    }

    /// <summary>Downloads the contents info file that were included on export of an package.</summary>
    /// <param name="transmittalUri">The transmittal.</param>
    /// <param name="isIncoming">Whether the package is incoming or not</param>
    /// <returns>Path to the file, or null if the contents file was not found for the package.</returns>
    public string DownloadPackageContentsFile(ILogContext logScope, PackageId transmittalUri, bool isIncoming)
    {
      var scope = logScope.CreateScope($"{nameof(DownloadPackageContentsFile)} ({transmittalUri}, {isIncoming})");
      scope.Log("Start.");

      var outgoingPackageFile = m_wsgClient.Operations.GetPackageContentsFile(transmittalUri.BentleyConnectKey, transmittalUri.Id, isIncoming);
      if (outgoingPackageFile == null)
      {
        scope.Log("Retrieved file url is null.");
        return null;
      }

      scope.Log("Starting to download file.");
      var packageFile = DownloadFile(scope, EnsureTempDirectory(), new DownloadFileUri(outgoingPackageFile.Url), outgoingPackageFile.Name, true, null, true);
      scope.Log("Starting to download finished.");

      return packageFile;
    }

    /// <summary>Prepares the specified transmittal for import of the in progress transmittal.</summary>
    /// <param name="transmittalUri">The transmittal.</param>
    /// <param name="importFolderPath">The import folder path.</param>
    /// <param name="targetLocationId">The target referenceId.</param>
    public bool PrepareToImportPackage(ILogContext logScope, PackageId transmittalUri, string importFolderPath, Guid targetLocationId, bool isIncoming)
    {
      logScope.Log("Client.Operations.ImportPackageContents ({0})", transmittalUri);
      var result = m_wsgClient.Operations.ImportPackageContents(transmittalUri.BentleyConnectKey, transmittalUri.Id, importFolderPath, isIncoming, FileSourceType.ProjectWiseExternal, targetLocationId.ToString());
      return result != null;
    }

    /// <summary>Prepares the specified transmittal for import of the responses.</summary>
    /// <param name="transmittalUri">The transmittal.</param>
    /// <param name="importFolderPath">The import folder path.</param>
    /// <param name="targetLocationId">The target referenceId.</param>
    /// <param name="isIncoming">True if the package is incoming</param>
    public bool PrepareToImportResponses(ILogContext logScope, PackageId transmittalUri, string importFolderPath, Guid targetLocationId, bool isIncoming)
    {
      logScope.Log("Client.Operations.ImportPackageResponses ({0})", transmittalUri);
      var result = m_wsgClient.Operations.ImportPackageResponses(transmittalUri.BentleyConnectKey, transmittalUri.Id, importFolderPath, isIncoming, FileSourceType.ProjectWiseExternal, targetLocationId.ToString());
      return result != null;
    }

    /// <summary>Downloads an file that is part of the transmittal.</summary>
    /// <param name="url">The URL of the file.</param>
    /// <param name="name">The name of the file.</param>
    /// <returns>A string containing the downloaded file. Empty if not found.</returns>
    public string DownloadPackageFile(ILogContext logScope, string url, string name)
    {
      return DownloadFile(logScope, EnsureTempDirectory(), new DownloadFileUri(url), name, true, null, true);
    }
    /// <summary>Downloads an file that is part of the transmittal.</summary>
    /// <param name="url">The URL of the file.</param>
    /// <param name="name">The name of the file.</param>
    /// <returns>A string containing the downloaded file. Empty if not found.</returns>
    public string DownloadPackageFile(ILogContext logScope, DownloadFileUri url, string name)
    {
      return DownloadFile(logScope, EnsureTempDirectory(), url, name, true, null, true);
    }
  }
}
