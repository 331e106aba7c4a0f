/*
 * Declares record insertion from a RevisionCapture, which returns a nullable id, and the loading
 * of a record entry by id.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
  using Connection;
  using Dto;
  using UploadClient;
  using UploadClient.Spi;

  internal interface IDistributionRecordApi
  {
    ulong? InsertRecord(IScopedConnection connection, RevisionCapture capture, ulong typeId);
    DistributionRecordEntry LoadEntryById(IScopedConnection connection, ulong id);
  }
}
